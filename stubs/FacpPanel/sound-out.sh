#!/bin/sh
# Sound output stand-in: ALSA's file plugin (asound.conf) pipes each played sound here. A line is
# added to $FACP_SOUND_FILE.log as the sound starts, and its raw samples are appended to
# $FACP_SOUND_FILE.
out="${FACP_SOUND_FILE:-/tmp/facp-sound.raw}"
echo "$(date '+%F %T') sound played" >> "$out.log"
cat >> "$out"
