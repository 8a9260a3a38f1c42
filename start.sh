#!/usr/bin/env bash
# Starts the page on 127.0.0.1: the API stand-in, fastcgi-mono-server4 and nginx; Ctrl-C ends them.
# The ports are set here, and can be changed through the environment.
HTTP_PORT=${HTTP_PORT:-8080} HTTPS_PORT=${HTTPS_PORT:-8443} API_PORT=${API_PORT:-8091} FASTCGI_PORT=${FASTCGI_PORT:-9001}
set -e
cd "$(dirname "$0")"
[ -f src/bin/App.dll ] && [ -f stubs/Api/bin/Debug/net48/Api.exe ] || dotnet build
mkdir -p run
[ -f run/cert.pem ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=127.0.0.1 \
    -keyout run/key.pem -out run/cert.pem 2>/dev/null
db=src/App_Data/selfdestruct.db
[ -f $db ] || { cat src/App_Data/schema.sql stubs/Api/SelfDestruct.sql
    echo "INSERT INTO SystemSettings VALUES ('#0080af', '#FFFFFF', 'https://127.0.0.1:$HTTPS_PORT/');"; } | sqlite3 $db
sed -e "s/@HTTP_PORT@/$HTTP_PORT/; s/@HTTPS_PORT@/$HTTPS_PORT/; s/@API_PORT@/$API_PORT/; s/@FASTCGI_PORT@/$FASTCGI_PORT/" \
    nginx.conf > run/nginx.conf
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
trap 'exit' INT TERM
mono stubs/Api/bin/Debug/net48/Api.exe "http://127.0.0.1:$API_PORT/api/" "$PWD/$db" & pids+=($!)
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$FASTCGI_PORT > run/fastcgi.log 2>&1 & pids+=($!)
nginx -p "$PWD/run" -c nginx.conf -e error.log -g 'daemon off;' & pids+=($!)
echo "Page: https://127.0.0.1:$HTTPS_PORT/default.aspx?id=1 (plain HTTP: http://127.0.0.1:$HTTP_PORT/)"
wait
