#!/bin/bash
# Starts the target-module stand-in (stubs/TargetModule) behind a pseudo-terminal and the firmware
# programmer (006, through its start.sh) joined to it, as a user runs them on this Linux machine:
#   - socat makes the pty and links it as /dev/ttyUSB_$PORT, so SerialPort.GetPortNames lists it
#     ("plugging in" the USB serial adapter; the link goes away when socat ends) and start.sh
#     registers it in Mono's registry as a VCP port,
#   - $PORT (e.g. COM7) in the program's working folder points at it: the program keeps only "COMn"
#     of a port name and Mono opens that name relative to the working folder,
#   - stubs/ptyserial (LD_PRELOAD) lets Mono's SerialPort open the pty.
# Usage: stubs/run-with-target.sh [--chip C8051F130|DS89C450] [--layout new|old] [--version x.y]
#                                 [--load file.hex] [--baud n] [-v] [-- programmer arguments]
# PORT (default COM7) names the port; NO_PROGRAMMER=1 starts only the stand-in (until Ctrl-C).
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
PORT="${PORT:-COM7}"
DEV="/dev/ttyUSB_$PORT"
APP_DIR="$ROOT/006_CALVEREXFirmwareProgrammer/src/bin/Debug/net48"

TARGET_ARGS=()
while [ $# -gt 0 ] && [ "$1" != "--" ]; do TARGET_ARGS+=("$1"); shift; done
[ "$1" = "--" ] && shift

mkdir -p "$ROOT/stubs/ptyserial/bin"
SHIM="$ROOT/stubs/ptyserial/bin/libptyserial.so"
gcc -shared -fPIC -O2 -o "$SHIM" "$ROOT/stubs/ptyserial/ptyserial.c" -ldl
dotnet build -nologo -v q -c Release "$ROOT/stubs/TargetModule/TargetModule.csproj" >/dev/null
[ -n "$NO_PROGRAMMER" ] || dotnet build -nologo -v q "$ROOT/006_CALVEREXFirmwareProgrammer/src/CALVEREXFirmwareProgrammer.vbproj" >/dev/null

socat PTY,link="$DEV",raw,echo=0 EXEC:"mono $ROOT/stubs/TargetModule/bin/Release/net48/TargetModule.exe${TARGET_ARGS[*]:+ ${TARGET_ARGS[*]}}" &
SOCAT=$!
trap 'kill $SOCAT 2>/dev/null; rm -f "$APP_DIR/$PORT"' EXIT
for _ in $(seq 50); do [ -e "$DEV" ] && break; sleep 0.1; done
mkdir -p "$APP_DIR"
ln -sfn "$DEV" "$APP_DIR/$PORT"
echo "Target module on $DEV ($PORT); socat pid $SOCAT (kill it to unplug)"

if [ -n "$NO_PROGRAMMER" ]; then
  wait $SOCAT
elif [ -n "$DISPLAY" ]; then
  LD_PRELOAD="$SHIM" "$ROOT/006_CALVEREXFirmwareProgrammer/start.sh" "$@"
else
  LD_PRELOAD="$SHIM" xvfb-run -a "$ROOT/006_CALVEREXFirmwareProgrammer/start.sh" "$@"
fi
