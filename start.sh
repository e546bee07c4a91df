#!/bin/bash
cd "$(dirname "$0")"
for p in src stubs/Mongo ${1:+tests}; do dotnet build $p || exit 1; done
trap 'pkill -P $$; pkill -f "=/:$PWD/src"' EXIT
mono stubs/Mongo/bin/Mongo.exe 27017 &
python3 -um smtpd -nc DebuggingServer 127.0.0.1:2525 > smtp.log &
while :; do fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:9000; done &
nginx -c $PWD/nginx.conf &
if [ "$1" ]; then mono tests/bin/Tests.exe; else wait; fi
