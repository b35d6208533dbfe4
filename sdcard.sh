# Sourced by start.sh and test.sh: makes $SDCARD (default ./sdcard) play the instrument's SD card.
# /SDMemory points at it, and it holds the folders and the board library files that the start-up
# looks for (copies of the board stand-in, which App.config maps the library names to).
SDCARD=$(realpath -m "${SDCARD:-sdcard}")
# /SDMemory is one for the whole machine: a second run waits until the first one ends.
exec 9>/tmp/adp600-sdmemory.lock
flock 9
mkdir -p "$SDCARD/ADP600/Databases"
ln -sfn "$SDCARD" /SDMemory
for board in tx25 tx53 txul; do
    cp src/bin/Release/net48/libwince.so "$SDCARD/ADP600/${board}_rfm340-dll.dll"
done
# The keys that the instrument's Windows CE registry always holds (Mono keeps the registry in
# files): the board's platform name, and Ident, which the instrument identity is written to.
reg=/etc/mono/registry/LocalMachine
mkdir -p "$reg/ident" "$reg/platform"
[ -e "$reg/platform/values.xml" ] || printf '<values>\n<value name="Name"\ntype="string">MX53 Platform</value>\n</values>\n' > "$reg/platform/values.xml"
# and the network adaptor's TCP/IP settings (config.network.tcpipregkey), which reports read.
mkdir -p "$reg/comm/fec1/parms/tcpip"
[ -e "$reg/comm/fec1/parms/tcpip/values.xml" ] || printf '<values>\n<value name="EnableDHCP"\ntype="int">1</value>\n</values>\n' > "$reg/comm/fec1/parms/tcpip/values.xml"
# Stand-ins for the Windows CE programs that the code starts (stubs/bin).
export PATH="$PWD/stubs/bin:$PATH"
