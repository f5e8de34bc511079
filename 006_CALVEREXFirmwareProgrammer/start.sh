#!/bin/bash
# Starts the Firmware Programmer under Mono as Windows would: from its own folder (where its help
# files are), with Mono's registry (MONO_REGISTRY_PATH) holding the serial ports there are under
# HKLM\HARDWARE\DEVICEMAP\SERIALCOMM, and the help viewer stand-in as MONO_HELP_VIEWER.
# Usage: start.sh [--dev] [--no-gui] [--filename FILE]... [FILE]...
here=$(cd "$(dirname "$0")" && pwd)
exe=${FIRMWARE_PROGRAMMER_EXE:-$here/src/bin/Debug/net48/CALVEREX.FirmwareProgrammer.exe}
export MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-$HOME/.mono/firmware-programmer}
export MONO_HELP_VIEWER=${MONO_HELP_VIEWER:-$here/../stubs/HelpViewer/help-viewer.sh}

# USB serial adapters are named like Windows' virtual COM ports (VCPn), the others SerialN.
key=$MONO_REGISTRY_PATH/LocalMachine/hardware/devicemap/serialcomm
mkdir -p "$key"
{
    echo "<values>"
    s=0; u=0
    for p in /dev/ttyS* /dev/ttyUSB* /dev/ttyACM*; do
        [ -e "$p" ] || continue
        case $p in
            /dev/ttyS*) name="\\Device\\Serial$s"; s=$((s + 1)) ;;
            *) name="\\Device\\VCP$u"; u=$((u + 1)) ;;
        esac
        printf '<value name="%s" type="string">%s</value>\n' "$name" "$p"
    done
    echo "</values>"
} > "$key/values.xml"

# File names given relative to the caller's folder still name the same files.
args=()
for a in "$@"; do
    [ -e "$a" ] && a=$(realpath "$a")
    args+=("$a")
done
cd "$(dirname "$exe")" && exec mono "$exe" "${args[@]}"
