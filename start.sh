#!/usr/bin/env bash
# Builds, starts the stand-in radio (stubs/FakeRadio) on the pty /dev/ttyUSB9 and then the program,
# under Xvfb when there is no display. Pick the port /dev/ttyUSB9 and click Connect.
# Usage: ./start.sh [model], model one of src/RadioDefinitions (default FT-991A).
set -euo pipefail
cd "$(dirname "$0")"
bash build.sh
here=$PWD
out=src/bin/Debug/net48
socat pty,link=/dev/ttyUSB9,raw,echo=0 \
    EXEC:"mono $here/stubs/FakeRadio/bin/Debug/net48/FakeRadio.exe $here/$out/RadioDefinitions/${1:-FT-991A}.xml" &
radio=$!
trap 'kill $radio 2>/dev/null' EXIT
sleep 1
echo "The stand-in radio (${1:-FT-991A}) answers on /dev/ttyUSB9."
export LD_PRELOAD=$here/stubs/ptyioctl.so FONTCONFIG_FILE=$here/stubs/fonts.conf
if [ -n "${DISPLAY:-}" ]; then
    mono --debug $out/YaesuCatControl.exe
else
    xvfb-run -a -s "-screen 0 1920x1200x24" mono --debug $out/YaesuCatControl.exe
fi
