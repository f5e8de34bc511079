#!/bin/bash
# Starts the target-module stand-in (stubs/TargetModule) behind a pseudo-terminal and the firmware
# programmer (006) joined to it, as a user runs them on this Linux machine:
#   - socat makes the pty and links it as /dev/ttyUSB_$PORT, so SerialPort.GetPortNames lists it
#     ("plugging in" the USB serial adapter; the link goes away when socat ends),
#   - $PORT (e.g. COM7) in the working folder points at it: the program keeps only "COMn" of a port
#     name and Mono opens that name relative to the working folder,
#   - a Mono registry (MONO_REGISTRY_PATH) gives the port the description "VCP0",
#   - stubs/ptyserial/libptyserial.so (LD_PRELOAD) lets Mono's SerialPort open the pty.
# Usage: stubs/run-with-target.sh [--chip C8051F130|DS89C450] [--layout new|old] [--version x.y]
#                                 [--load file.hex] [-v] [-- programmer arguments]
# Environment: PORT (default COM7), RUN_DIR (working folder, default /tmp/calverex-target),
#              NO_PROGRAMMER=1 starts only the stand-in (stops on Ctrl-C).
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
PORT="${PORT:-COM7}"
RUN_DIR="${RUN_DIR:-/tmp/calverex-target}"
DEV="/dev/ttyUSB_$PORT"

TARGET_ARGS=()
while [ $# -gt 0 ] && [ "$1" != "--" ]; do TARGET_ARGS+=("$1"); shift; done
[ "$1" = "--" ] && shift

# build the shim, the stand-in and the programmer
mkdir -p "$ROOT/stubs/ptyserial/bin" "$RUN_DIR"
SHIM="$ROOT/stubs/ptyserial/bin/libptyserial.so"
gcc -shared -fPIC -O2 -o "$SHIM" "$ROOT/stubs/ptyserial/ptyserial.c" -ldl
dotnet build -nologo -v q -c Release "$ROOT/stubs/TargetModule/TargetModule.csproj" >/dev/null
STANDIN="$ROOT/stubs/TargetModule/bin/Release/net48/TargetModule.exe"
if [ -z "$NO_PROGRAMMER" ]; then
  dotnet build -nologo -v q "$ROOT/006_CALVEREXFirmwareProgrammer/src/CALVEREXFirmwareProgrammer.vbproj" >/dev/null
  APP="$ROOT/006_CALVEREXFirmwareProgrammer/src/bin/Debug/net48/CALVEREX.FirmwareProgrammer.exe"
fi

# the port's description in HKLM\HARDWARE\DEVICEMAP\SERIALCOMM
export MONO_REGISTRY_PATH="$RUN_DIR/registry"
mkdir -p "$MONO_REGISTRY_PATH/LocalMachine/hardware/devicemap/serialcomm"
cat > "$MONO_REGISTRY_PATH/LocalMachine/hardware/devicemap/serialcomm/values.xml" <<EOF
<values>
<value name="\\Device\\VCP0"
type="string">$DEV</value>
</values>
EOF

# the target module on its serial port
socat PTY,link="$DEV",raw,echo=0 EXEC:"mono $STANDIN ${TARGET_ARGS[*]}" &
SOCAT=$!
trap 'kill $SOCAT 2>/dev/null; rm -f "$RUN_DIR/$PORT"' EXIT
for _ in $(seq 50); do [ -e "$DEV" ] && break; sleep 0.1; done
ln -sfn "$DEV" "$RUN_DIR/$PORT"
echo "Target module on $DEV (program port $PORT, working folder $RUN_DIR); socat pid $SOCAT"

cd "$RUN_DIR"
if [ -n "$NO_PROGRAMMER" ]; then
  wait $SOCAT
elif [ -n "$DISPLAY" ]; then
  LD_PRELOAD="$SHIM" mono "$APP" "$@"
else
  LD_PRELOAD="$SHIM" xvfb-run -a mono "$APP" "$@"
fi
