#!/bin/bash
# Builds the site and serves src/ at http://127.0.0.1:8080/michhome.aspx until stopped.
cd "$(dirname "$0")"
dotnet build src/App.vbproj || exit 1
fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:9000 &
exec nginx -p "$PWD" -c nginx.conf -g 'daemon off;'
