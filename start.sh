#!/usr/bin/env bash
# Builds the HR handlers, then serves site/ at http://127.0.0.1:$PORT/ (default 8080): nginx in front of
# fastcgi-mono-server4, both on loopback. Relative folders in the settings (App_Data/...) resolve
# against the folder that this is started in. Stops both on exit (Ctrl-C or SIGTERM).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
dotnet build "$here/src/HR.vbproj" -nologo -v q

run=$(mktemp -d)
stop() { trap - EXIT INT TERM; kill $(jobs -p) 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; exit 0; }
trap stop EXIT INT TERM

cat > "$run/nginx.conf" <<EOF
daemon off;
user $(id -un) $(id -gn);
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  proxy_temp_path $run/proxy;
  uwsgi_temp_path $run/uwsgi;
  scgi_temp_path $run/scgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$port;
    root $here/site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$run/fastcgi.sock;
    }
  }
}
EOF

MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$here/site" --socket=unix --filename="$run/fastcgi.sock" &
nginx -c "$run/nginx.conf" -p "$run" &
echo "Serving $here/site at http://127.0.0.1:$port/"
wait -n
