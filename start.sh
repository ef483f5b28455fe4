#!/usr/bin/env bash
set -e
cd "$(dirname "$0")"
mkdir -p .run
dotnet build src -v q -nologo
dotnet build stubs -v q -nologo
pkill -f 'fastcgi-mono-server4|SqlServerStub.exe' || true
[ -f .run/nginx.pid ] && nginx -p "$PWD/" -c nginx.conf -s stop || true
sleep 1
nohup mono stubs/bin/Debug/net48/SqlServerStub.exe src/RSVP.sql .run/wedding.db > .run/stub.log 2>&1 &
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 &
nginx -p "$PWD/" -c nginx.conf
curl -sf -o /dev/null --retry 60 --retry-delay 1 --retry-connrefused http://127.0.0.1:8080/default2.aspx
