#!/usr/bin/env bash
# Builds the service and starts it on http://127.0.0.1:8080/WEBSERVICE.asmx (nginx in front of
# mono-fastcgi-server4), with the SQL Server stand-in of stubs/SqlServer on 127.0.0.1:1433.
# "bash run.sh test" runs the tests against them instead of waiting, then stops them.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build src/WebApplication1.vbproj
dotnet build stubs/SqlServer/SqlServer.vbproj
mono stubs/SqlServer/bin/SqlServer.exe src/App_Data/DemandResponse.sql & pids=$!
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 & pids="$pids $!"
nginx -p "$PWD/src/" -c "$PWD/nginx.conf" & pids="$pids $!"
trap 'kill $pids' EXIT
for _ in {1..60}; do curl -sf -o /dev/null http://127.0.0.1:8080/WEBSERVICE.asmx && break; sleep 1; done
echo "Service answering on http://127.0.0.1:8080/WEBSERVICE.asmx"
if [ "$1" = test ]; then dotnet test tests; else wait; fi
