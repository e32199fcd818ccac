#!/bin/sh
# Start command: builds the launcher and the SwissPhone stand-in, serves stubs/site on 127.0.0.1 as update site
# and mirror, runs the launcher under Mono with stubs/ (regsvr32.exe) on PATH, and stops the server when it ends.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dotnet build "$here/../src" -v q -nologo
dotnet build "$here/SwissPhone" -v q -nologo
port=${PORT:-8000}
python3 -m http.server "$port" --bind 127.0.0.1 --directory "$here/site" >/dev/null 2>&1 &
server=$!
trap 'kill $server' EXIT
sleep 1
SITE1=${SITE1:-http://127.0.0.1:$port/} SITE2=${SITE2:-http://127.0.0.1:$port/} PATH="$here:$PATH" MONO_IOMAP=all \
  mono "$here/../src/bin/Debug/net48/swissPhoneUpdate.exe"
