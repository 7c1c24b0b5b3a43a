#!/usr/bin/env bash
# Serves the WhatIsMyIP service on http://127.0.0.1:8001/AddressInfoSRVC.asmx (build src/ first):
# fastcgi-mono-server4 runs the app in src/ on 127.0.0.1:9001 and nginx hands it the requests.
# Both stop when this script ends.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
sed "s|APP_ROOT|$here/src|" "$here/nginx.conf" > "$run/nginx.conf"
fastcgi-mono-server4 --applications=/:"$here/src" --socket=tcp:127.0.0.1:9001 &
nginx -p "$run" -c "$run/nginx.conf" -g 'daemon off;' &
wait
