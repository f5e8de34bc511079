#!/bin/sh
# Sound output stand-in: ALSA's file plugin (asound.conf) pipes each played sound here. The raw
# samples are appended to $FACP_SOUND_FILE and one line per sound to $FACP_SOUND_FILE.log.
out="${FACP_SOUND_FILE:-/tmp/facp-sound.raw}"
n=$(tee -a "$out" | wc -c)
echo "$(date '+%F %T') played $n bytes" >> "$out.log"
