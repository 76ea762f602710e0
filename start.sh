#!/usr/bin/env bash
# Starts the site on http://127.0.0.1:$PORT (8080 unless set): nginx, and fastcgi-mono-server4 on the next
# port; creates the database and builds when needed, and stops both servers when it ends.
set -e
cd "$(dirname "$0")"
port=${PORT:-8080}
[ -f src/App_Data/app.db ] || sqlite3 src/App_Data/app.db < src/App_Data/schema.sql
if [ ! -f src/bin/App.dll ] || [ -n "$(find src stubs -newer src/bin/App.dll \( -name '*.vb' -o -name '*.vbproj' \))" ]; then
    dotnet build src/App.vbproj >&2
fi
run=$(mktemp -d)
sed "s|@RUN@|$run|; s|@PORT@|$port|; s|@FASTCGI@|$((port + 1))|; s|@ROOT@|$PWD/src|" nginx.conf > "$run/nginx.conf"
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap exit INT TERM
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$((port + 1)) &
nginx -c "$run/nginx.conf" -g 'daemon off;' &
echo "Site at http://127.0.0.1:$port/" >&2
wait
