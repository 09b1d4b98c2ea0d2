#!/usr/bin/env bash
# Starts the site: Mono's ASP.NET FastCGI server on 127.0.0.1:9000 serving web/, and nginx on 127.0.0.1:8080 in front of it.
# Stop with: ./start.sh stop
cd "$(dirname "$0")"
if [ "$1" = "stop" ]; then
  nginx -p "$PWD/" -c nginx.conf -s stop 2>/dev/null
  pkill -f "fastcgi-mono-server4.*applications=/:$PWD/web" ; exit 0
fi
export MONO_IOMAP=all
# Mono compiles Visual Basic at run time with "vbnc" from PATH: the stand-in in stubs/vbnc.
export PATH="$PWD/stubs/vbnc:$PATH"
nohup fastcgi-mono-server4 /applications=/:"$PWD/web/" /socket=tcp:127.0.0.1:9000 /logfile=/tmp/drataVia-fastcgi.log /printlog > /tmp/drataVia-fastcgi.out 2>&1 &
nginx -p "$PWD/" -c nginx.conf
for i in $(seq 1 60); do [ "$(curl -s -o /dev/null -w "%{http_code}" http://127.0.0.1:8080/)" != 502 ] && break; sleep 1; done
echo "serving http://127.0.0.1:8080/"
