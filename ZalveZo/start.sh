#!/usr/bin/env bash
# Starts the activation page on 127.0.0.1 and prints its address: the licence-server stand-in,
# fastcgi-mono-server4 (the site is src/) and nginx (web/nginx.conf). `bash start.sh stop` stops them.
# ZALVEZO_RUN sets the folder for pids and logs, ZALVEZO_SITE the site folder (default src/); ZALVEZO_NOBUILD=1 skips the build.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=${ZALVEZO_RUN:-/tmp/zalvezo}
site=${ZALVEZO_SITE:-$here/src}
export MONO_IOMAP=all TZ=UTC LANG=en_US.UTF-8 LC_ALL=en_US.UTF-8
licence=$here/../stubs/LicenceServer

stop() {
    for p in nginx fastcgi licence; do
        if [ -f "$run/$p.pid" ]; then kill "$(cat "$run/$p.pid")" 2>/dev/null || true; rm -f "$run/$p.pid"; fi
    done
}
stop
[ "${1:-}" = stop ] && exit 0

if [ -z "${ZALVEZO_NOBUILD:-}" ]; then
    dotnet build "$here/src/ZalveZo.csproj" -nologo -v q >/dev/null
    dotnet build "$licence/LicenceServer.csproj" -nologo -v q >/dev/null
fi
mkdir -p "$run/tmp"
mono "$licence/bin/Debug/net48/LicenceServer.exe" 9096 >"$run/licence.log" 2>&1 &
echo $! >"$run/licence.pid"
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:9095 >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
nginx -p "$run" -c "$here/web/nginx.conf"

url=http://127.0.0.1:8095/Default.aspx
for _ in $(seq 60); do
    curl -sf -o /dev/null -m 60 "$url" && break
    sleep 1
done
echo "$url"
