#!/usr/bin/env bash
# Builds the site and serves it on http://127.0.0.1:${PORT:-8080}/logins/saml.aspx until stopped.
set -e
cd "$(dirname "$0")"
dotnet build -v q src/App.vbproj
port=${PORT:-8080}
fcgi=$((port + 1000))
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
sed -e "s|PORT|$port|; s|FCGI|$fcgi|; s|SITE|$PWD/src|" nginx.conf > "$run/nginx.conf"
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$fcgi &
nginx -p "$run" -c "$run/nginx.conf" &
echo "Serving http://127.0.0.1:$port/logins/saml.aspx"
wait
