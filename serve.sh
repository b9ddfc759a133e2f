#!/usr/bin/env bash
# Serves a WAML site (default src/) on http://127.0.0.1:PORT/ (default 8080) until Ctrl-C:
# nginx in front, fastcgi-mono-server4 on PORT+1 behind it.
set -eu
cd "$(dirname "$0")"
site=$(realpath "${1:-src}")/ port=${2:-8080}
[ -f src/bin/WAML.dll ] || dotnet build src/WAML.vbproj
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off; pid $run/nginx.pid; error_log $run/error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$port; root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$((port + 1));
    }
  }
}
CONF
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap exit INT TERM
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1)) &
nginx -c "$run/nginx.conf" -e "$run/error.log" &
wait
