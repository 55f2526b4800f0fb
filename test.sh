#!/usr/bin/env bash
# Builds, serves a copy of the app on a fresh test database at 127.0.0.1:8090, runs the tests and stops the host.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
dotnet build "$here/src/App.vbproj" -nologo -v q
app=$(mktemp -d)
cp -r "$here/src/bin" "$here/src/Web.config" "$app/"
mkdir "$app/App_Data"
cat "$here/src/App_Data/LabPortal.sql" "$here/tests/seed.sql" | sqlite3 "$app/App_Data/LabPortal.db"
APP=$app PORT=8090 FCGI_PORT=9090 "$here/start.sh" > "$app/host.log" 2>&1 &
host=$!
trap 'kill $host; wait $host; rm -rf "$app"' EXIT
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8090/LPLogin.aspx && break; sleep 1; done
LP_URL=http://127.0.0.1:8090/ LP_APP_DATA=$app/App_Data dotnet test "$here/tests/Tests.vbproj" -nologo
