#!/usr/bin/env bash
# Runs a whole Live Update here: serves an update package holding the Virtual Desk stand-in from
# 127.0.0.1, copies the stand-in registry settings into a run folder of its own and starts CYDADEX.
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/src" -nologo -v q
dotnet build "$root/stubs/VirtualDesk" -nologo -v q
run=$(mktemp -d)
cp -r "$root/stubs/registry" "$run/registry"
mkdir "$run/www"
(cd "$root/stubs/VirtualDesk/bin/Debug/net48" && zip -q "$run/update.zip" VirtualDesk.exe)
# The package is encrypted as Live Update decrypts it: Rijndael (AES-128, CBC), key and IV the
# UTF-16 bytes of the Password setting padded with '*' or cut to 8 characters.
password=$(grep -A1 '"Password"' "$run/registry/LocalMachine/software/draronex/values.xml" | sed -n 's/.*>\(.*\)<.*/\1/p')
padded="$password********"
key=$(printf '%s' "${padded:0:8}" | iconv -t UTF-16LE | xxd -p)
openssl enc -aes-128-cbc -K "$key" -iv "$key" -in "$run/update.zip" -out "$run/www/update.pkg"
python3 -m http.server 8765 --bind 127.0.0.1 --directory "$run/www" >/dev/null 2>&1 &
server=$!
trap 'kill $server' EXIT
sleep 1
echo "Live Update runs in $run"
cd "$run"
MONO_IOMAP=all MONO_REGISTRY_PATH="$run/registry" mono "$root/src/bin/Debug/net48/CYDADEX.exe"
