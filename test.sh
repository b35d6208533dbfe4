#!/usr/bin/env bash
# Builds the program, its stand-ins and its tests, then runs the tests under Mono on a fresh
# stand-in SD card (/SDMemory points at a new empty folder for the run).
set -e -o pipefail
cd "$(dirname "$0")"
dotnet build tests/ADP600.Tests -c Release -nologo -v q
export SDCARD=$(mktemp -d)
. ./sdcard.sh
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
run() {
    MONO_IOMAP=all xvfb-run -a -s "-screen 0 480x800x24" mono "$runner" tests/ADP600.Tests/bin/Release/net48/ADP600.Tests.dll -noshadow -parallel none "$@" |
        # Mono reports every X11 error with a stack trace (closed screens without a window manager):
        # those reports are left out of the output.
        awk '/^X11 Error encountered/ { skip = 1 } !skip { print } skip && /^$/ { skip = 0 }'
}
# The whole suite runs a process for each test class: in one long run the X11 errors of the
# closed screens piled up until Mono's drawing stalled.
if [ $# -gt 0 ]; then
    run "$@"
else
    for class in $(cd tests/ADP600.Tests && ls *Tests.vb | sed 's/\.vb$//'); do
        run -class "ADP600.Tests.$class"
    done
fi
