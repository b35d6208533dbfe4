#!/usr/bin/env bash
# Builds and starts the program under Mono with the stand-ins, on the stand-in SD card ./sdcard
# (or $SDCARD). Without a display it runs under Xvfb on a 480 x 800 screen, with a window manager
# that shows each form full-screen as Windows CE does.
set -e
cd "$(dirname "$0")"
dotnet build src -c Release -nologo -v q
. ./sdcard.sh
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then
    exec mono src/bin/Release/net48/ADP600.exe "$@"
else
    exec xvfb-run -a -s "-screen 0 480x800x24" sh -c 'matchbox-window-manager -use_titlebar no & exec mono src/bin/Release/net48/ADP600.exe "$@"' sh "$@"
fi
