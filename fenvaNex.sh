#!/usr/bin/env bash
# Starts the stand-ins (stubs/Servidores), then fenvaNex.exe from its own folder with the given
# arguments, and stops the stand-ins when it ends. FENVANEX_DIR: another program folder, into which
# the build is copied.
raiz=$(cd "$(dirname "$0")" && pwd)
salida="$raiz/src/bin/Debug/net48"
dir=${FENVANEX_DIR:-$salida}
[ "$dir" = "$salida" ] || cp -u "$salida"/*.exe "$salida"/*.dll "$salida"/*.config "$dir"/
mono "$raiz/stubs/Servidores/bin/Debug/net48/Servidores.exe" &
stubs=$!
trap 'kill $stubs; wait $stubs 2>/dev/null' EXIT
sleep 1
cd "$dir" && MONO_IOMAP=all http_proxy=http://127.0.0.1:8980/ mono fenvaNex.exe "$@"
