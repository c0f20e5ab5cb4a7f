#!/usr/bin/env bash
# Stops the site that start.sh started.
cd "$(dirname "$0")/../run" || exit 0
[ -f nginx.pid ] && nginx -c "$PWD/nginx.conf" -s stop
[ -f fastcgi.pid ] && kill "$(cat fastcgi.pid)" 2>/dev/null
[ -f xvfb.pid ] && kill "$(cat xvfb.pid)" 2>/dev/null
rm -f fastcgi.pid xvfb.pid
