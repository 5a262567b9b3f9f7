#!/usr/bin/env bash
# Stops what ./start-web.sh started: nginx and fastcgi-mono-server4, by their pid files in ./run.
cd "$(dirname "$0")/run" 2>/dev/null || exit 0
[ -f nginx.pid ] && kill "$(cat nginx.pid)" 2>/dev/null
[ -f fastcgi.pid ] && kill "$(cat fastcgi.pid)" 2>/dev/null
rm -f nginx.pid fastcgi.pid
exit 0
