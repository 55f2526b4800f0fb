#!/usr/bin/env bash
# Serves the built app at http://127.0.0.1:$PORT/LPAjaxRequest.aspx: fastcgi-mono-server4 with nginx in front.
# Runs in the foreground; Ctrl-C stops both. APP, PORT and FCGI_PORT may be set to serve elsewhere.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
APP=${APP:-$here/src}
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
[ -f "$APP/App_Data/LabPortal.db" ] || sqlite3 "$APP/App_Data/LabPortal.db" < "$APP/App_Data/LabPortal.sql"
prefix=$(mktemp -d)
mkdir "$prefix/tmp"
sed -e "s|@PORT@|$PORT|" -e "s|@FCGI_PORT@|$FCGI_PORT|" -e "s|@APP@|$APP|" "$here/nginx.conf" > "$prefix/nginx.conf"
fastcgi-mono-server4 /applications=/:"$APP" /socket=tcp:127.0.0.1:"$FCGI_PORT" &
fcgi=$!
nginx -p "$prefix" -c "$prefix/nginx.conf" &
web=$!
trap 'kill $fcgi $web 2>/dev/null; wait; rm -rf "$prefix"' EXIT
trap 'exit 0' INT TERM
echo "Serving http://127.0.0.1:$PORT/LPAjaxRequest.aspx"
wait
