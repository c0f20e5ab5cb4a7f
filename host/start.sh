#!/usr/bin/env bash
# Builds the site and starts it on 127.0.0.1:$PORT (default 8080): nginx in front of
# fastcgi-mono-server4, which has a virtual display (Xvfb) and whose working folder run/ holds the
# drive c: (also C:), the registry folder of the Windows stand-in, and the logs. host/stop.sh
# stops all three.
set -e
cd "$(dirname "$0")/.."
ROOT=$PWD SITE=$PWD/002_VB/src RUN=$PWD/run
PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9090}
dotnet build "$SITE/VB.csproj" -nologo -v q
bash host/seed-registry.sh
bash host/stop.sh 2>/dev/null || true
mkdir -p "$SITE/uploadDir" "$RUN/c:/briefcase/temp" "$RUN/registry" "$RUN/logs" "$RUN/nginx"
ln -sfn c: "$RUN/C:"
# A virtual display on a free number: the library's Delete and Rename retries call Windows Forms.
rm -f "$RUN/xvfb.display"
setsid Xvfb -displayfd 3 -nolisten tcp 3> "$RUN/xvfb.display" > "$RUN/logs/xvfb.log" 2>&1 < /dev/null &
echo $! > "$RUN/xvfb.pid"
for i in $(seq 100); do [ -s "$RUN/xvfb.display" ] && break; sleep 0.1; done
sed -e "s#@USER@#$(id -un)#; s#@RUN@#$RUN#g; s#@SITE@#$SITE#; s#@PORT@#$PORT#; s#@FCGI_PORT@#$FCGI_PORT#" \
    host/nginx.conf > "$RUN/nginx.conf"
cd "$RUN"
DISPLAY=:$(cat xvfb.display) MONO_IOMAP=all AF_REGISTRY="$RUN/registry" LD_LIBRARY_PATH="$SITE/bin" \
    setsid fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FCGI_PORT \
    > logs/fastcgi.log 2>&1 < /dev/null &
echo $! > fastcgi.pid
nginx -c "$RUN/nginx.conf"
for i in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:$PORT/WebForm1.aspx" && break
    sleep 1
done
echo "Site: http://127.0.0.1:$PORT/MultiAFForm.aspx"
