#!/bin/bash
# Starts the fire alarm panel's event output stand-in (stubs/FacpPanel) behind a pseudo-terminal and
# FacpListener (004) beside it, as a user runs them on this Linux machine:
#   - socat makes the pty and links it as $PANEL_PORT (default /dev/ttyUSB_FACP), so
#     SerialPort.GetPortNames lists it in the program's port list,
#   - stubs/ptyserial/libptyserial.so (LD_PRELOAD) lets Mono's SerialPort open the pty,
#   - the sound output goes through ALSA to stubs/FacpPanel/sound-out.sh (there is no sound card):
#     every played sound adds a line to $FACP_SOUND_FILE.log,
#   - events for the panel to send: append lines to $RUN_DIR/panel-events, e.g.
#       echo "AL 01:0023 62 Smoke detector lobby" >> /tmp/facp-panel/panel-events
#     (format in stubs/FacpPanel/Program.cs).
# Usage: stubs/run-facplistener.sh [FacpPanel arguments, e.g. --node 3]
# Environment: RUN_DIR (working folder, default /tmp/facp-panel), PANEL_PORT, FACP_SOUND_FILE
#              (default $RUN_DIR/sound.raw), NO_LISTENER=1 starts only the stand-in.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
RUN_DIR="${RUN_DIR:-/tmp/facp-panel}"
DEV="${PANEL_PORT:-/dev/ttyUSB_FACP}"
EVENTS="$RUN_DIR/panel-events"

mkdir -p "$ROOT/stubs/ptyserial/bin" "$RUN_DIR"
SHIM="$ROOT/stubs/ptyserial/bin/libptyserial.so"
gcc -shared -fPIC -O2 -o "$SHIM" "$ROOT/stubs/ptyserial/ptyserial.c" -ldl
dotnet build -nologo -v q -c Release "$ROOT/stubs/FacpPanel/FacpPanel.csproj" >/dev/null
STANDIN="$ROOT/stubs/FacpPanel/bin/Release/net48/FacpPanel.exe"
if [ -z "$NO_LISTENER" ]; then
  dotnet build -nologo -v q "$ROOT/004_FacpListening/src/FacpListener.csproj" >/dev/null
  APP="$ROOT/004_FacpListening/src/bin/Debug/net48/FacpListener.exe"
fi

export ALSA_CONFIG_PATH="$ROOT/stubs/FacpPanel/asound.conf"
export FACP_SOUND_SINK="$ROOT/stubs/FacpPanel/sound-out.sh"
export FACP_SOUND_FILE="${FACP_SOUND_FILE:-$RUN_DIR/sound.raw}"

: > "$EVENTS"
socat PTY,link="$DEV",raw,echo=0 EXEC:"mono $STANDIN --events $EVENTS $*" &
SOCAT=$!
trap 'kill $SOCAT 2>/dev/null' EXIT
for _ in $(seq 50); do [ -e "$DEV" ] && break; sleep 0.1; done
echo "Panel on $DEV, events from $EVENTS, sounds logged to $FACP_SOUND_FILE.log; socat pid $SOCAT"

cd "$RUN_DIR"
if [ -n "$NO_LISTENER" ]; then
  wait $SOCAT
elif [ -n "$DISPLAY" ]; then
  LD_PRELOAD="$SHIM" mono "$APP"
else
  LD_PRELOAD="$SHIM" xvfb-run -a mono "$APP"
fi
