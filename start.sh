#!/usr/bin/env bash
# Builds the updater, serves stubs/ as the update server and runs one update beside the built exe.
set -e
cd "$(dirname "$0")"
dotnet build src
out=src/bin/Debug/net48
install -m 755 stubs/app.sh "$out/app.sh"
echo "Readme of the updated application, version 1." > "$out/readme.txt"
python3 -m http.server 8765 --bind 127.0.0.1 --directory stubs & server=$!
trap 'kill $server' EXIT
sleep 1
run=(mono "$out/SELDANEXSoftwareUpdater.exe" http://127.0.0.1:8765/update-server.example/files.txt app.sh notes.txt)
export MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then "${run[@]}"; else xvfb-run -a "${run[@]}"; fi
