#!/usr/bin/env bash
# Lays out the unit folder (the CE file system of the A/C service unit) with the built programs and
# the stand-ins, then starts one program in it:  ./start.sh app | server | updater | pelvebex | unit | exec CMD..
#   pelvebex runs the PelveBex workshop server stand-in (PELVEBEX_HOST, PELVEBEX_PORT: 127.0.0.1, 8443).
#   unit     only lays the unit out;  exec runs CMD in it.  UNIT=<folder> picks another unit folder
#   (default ./unit).
# Build first: make -C stubs/native && dotnet build AC788.sln
set -e
here=$(cd "$(dirname "$0")" && pwd)
unit=$(mkdir -p "${UNIT:-$here/unit}" && cd "${UNIT:-$here/unit}" && pwd)
cfg=${CONFIGURATION:-Debug}
out() { echo "$here/$1/bin/$cfg/net48"; }

mkdir -p "$unit"/NANDFlash/ac "$unit"/SDMemory/{i,u,r,db,Reports} "$unit"/Server "$unit"/Windows
# CE system folder: the OS version file (2nd and 3rd lines: the OS build date d/m/yyyy and time hh.mm.ss,
# which the app reads), the native stand-ins and the Compact Framework stand-in.
[ -f "$unit/Windows/osversion" ] || printf 'WinCE 6.00\r\n16/11/2015\r\n10.30.00\r\n' > "$unit/Windows/osversion"
cp --remove-destination "$here"/stubs/native/lib*.so "$unit/Windows/" 2>/dev/null || true
# The unit's registry (Mono keeps it in files): the Ethernet adapter's key the network setup writes.
mkdir -p "$unit/Windows/registry/LocalMachine/comm/fec1/parms/tcpip"
cp --remove-destination "$(out stubs/Microsoft.WindowsCE.Forms)"/Microsoft.WindowsCE.Forms.dll "$unit/Windows/"
# The app's data and art (blank placeholders) where the unit keeps them; what the user changed stays.
cp -rn "$here"/003_AC788app/data/. "$unit/NANDFlash/ac/"
mkdir -p "$unit/Program Files/ac" && mv -f "$unit/NANDFlash/ac/indignato.bmp" "$unit/Program Files/ac/"
# The sample vehicle database also on the SD card, where UPDATE > database takes it from.
cp -n "$here"/003_AC788app/data/dbecold.db "$unit/SDMemory/db/"
# The programs where the unit keeps them: the app and the server in the flash, the updater on the SD card;
# a newer build only, and under the unit's name rules (the updater writes Ac788App.exe).
install() {
  local dir="${@: -1}" f n
  for f in "${@:1:$#-1}"; do
    n=$(find "$dir" -maxdepth 1 -iname "$(basename "$f")" -print -quit); cp -u "$f" "${n:-$dir/}"
  done
}
install "$(out 001_SERVERAC788/src)"/SERVER_AC788.exe "$unit/NANDFlash/ac/"
[ -f "$(out 003_AC788app/src)/AC788app.exe" ] && install "$(out 003_AC788app/src)"/*.{exe,dll} "$unit/NANDFlash/ac/"
[ -f "$(out 002_updAC788/src)/updAC788.exe" ] && install "$(out 002_updAC788/src)"/*.{exe,dll} "$unit/SDMemory/"
# The unit's launcher (the app starts it to update) and media player (the video item starts it from the
# app's folder): stand-ins.
cp --remove-destination "$(out stubs/launch)"/launch.exe "$unit/Windows/"
cp --remove-destination "$(out stubs/player)"/player.exe "$unit/NANDFlash/ac/"
# The device and WiFi libraries' files, which the app looks for with a version in its folder at start (MZ
# files holding VS_FIXEDFILEINFO 1.0.0.0; the calls go to lib<name>.so), and the networks the WiFi sees.
for f in AC788lib 1234WFlib; do
  { printf 'MZ\0\0\275\4\357\376\0\0\1\0\0\0\1\0'; head -c 40 /dev/zero; } > "$unit/NANDFlash/ac/$f.dll"
done
cp -n "$here/stubs/native/wifi.ini" "$unit/Windows/"
# The Ethernet adapter's settings the network setup edits (the app never adds keys to it).
[ -f "$unit/NANDFlash/ac/FEC1.cfg" ] || printf '[TYPE]\r\nAddressType = DHCP\r\n[IPInformation]\r\nIp = 127.0.0.1\r\nSubnet = 255.0.0.0\r\nGateway = 127.0.0.1\r\n' > "$unit/NANDFlash/ac/FEC1.cfg"

# The PelveBex workshop server stand-in (another machine on the unit's network) with its data, an HTTPS
# certificate made once per unit (Mono's HttpListener reads it from $XDG_CONFIG_HOME/.mono/httplistener;
# cert-sync makes Mono trust it, in a user store of the unit's own, $XDG_CONFIG_HOME/.mono, that no other
# unit's runs on this machine touch), and the unit's PELVEBEX.cfg pointing at it.
pbx="$unit/PelveBex" pbxhost=${PELVEBEX_HOST:-127.0.0.1} pbxport=${PELVEBEX_PORT:-8443}
mkdir -p "$pbx/.mono/httplistener"
[ -f "$(out stubs/PelveBexServer)/PelveBexServer.exe" ] && cp --remove-destination "$(out stubs/PelveBexServer)"/*.{exe,dll} "$pbx/"
[ -f "$pbx/pelvebex.json" ] || cp "$here/stubs/PelveBexServer/pelvebex.json" "$pbx/"
if [ ! -f "$pbx/cert.pem" ]; then
  san="DNS:$pbxhost"; [[ $pbxhost =~ ^[0-9.]+$ ]] && san="IP:$pbxhost,$san"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=PelveBex stand-in $(date +%s%N)" -addext "subjectAltName=$san" \
    -addext "basicConstraints=critical,CA:TRUE" -keyout "$pbx/key.pem" -out "$pbx/cert.pem" 2>/dev/null
fi
openssl x509 -in "$pbx/cert.pem" -outform DER -out "$pbx/.mono/httplistener/$pbxport.cer"
openssl rsa -in "$pbx/key.pem" -outform PVK -pvk-none -out "$pbx/.mono/httplistener/$pbxport.pvk" 2>/dev/null
export XDG_CONFIG_HOME="$unit"
cert-sync --quiet --user "$pbx/cert.pem"
[ -f "$unit/NANDFlash/ac/PELVEBEX.cfg" ] || printf '[PELVEBEXInformation]\r\nIp = %s\r\nTCPPort = %s\r\nUser = unit\r\nPassword = pelvebex\r\nLAST_CONNECTION_STATUS = FALSE\r\n' \
  "$pbxhost" "$pbxport" > "$unit/NANDFlash/ac/PELVEBEX.cfg"

export LD_LIBRARY_PATH="$unit/Windows${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_PATH="$unit/Windows${MONO_PATH:+:$MONO_PATH}"
export MONO_IOMAP=all CE_ROOT="$unit" MONO_REGISTRY_PATH="$unit/Windows/registry"
[ -f "$unit/Windows/libcefs.so" ] && export LD_PRELOAD="$unit/Windows/libcefs.so${LD_PRELOAD:+:$LD_PRELOAD}"

case "$1" in
  app) exe=NANDFlash/ac/AC788app.exe ;;
  server) exe=NANDFlash/ac/SERVER_AC788.exe ;;
  updater) exe=SDMemory/updAC788.exe ;;
  pelvebex) cd "$pbx"; exec env -u LD_PRELOAD XDG_CONFIG_HOME="$pbx" mono PelveBexServer.exe "$pbxhost" "$pbxport" ;;
  unit) exit 0 ;;
  exec) shift; cd "$unit"; exec "$@" ;;   # any command in the unit's environment (the tests)
  *) echo "usage: $0 app|server|updater|pelvebex|unit" >&2; exit 2 ;;
esac
cd "$unit"
if [ -z "$DISPLAY" ]; then exec xvfb-run -a -s "-screen 0 1024x768x24" mono "$exe"; fi
exec mono "$exe"
