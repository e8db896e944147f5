#!/bin/bash
# Serves the site as the ASP.NET application $APP (/BelleviaMenuBuilder by default) on
# 127.0.0.1:$PORT (8080 by default) with mono-fastcgi-server4 behind nginx, in the foreground
# until Ctrl-C. SITE names the folder served (001_MenuBuilder/src by default, built first).
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
APP=${APP:-/BelleviaMenuBuilder}
SITE=$(realpath "${SITE:-001_MenuBuilder/src}")
dotnet build 001_MenuBuilder/src/MenuBuilder.vbproj -nologo -v q
RUN=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$RUN"' EXIT
trap 'exit 0' INT TERM
cat > "$RUN/nginx.conf" <<CONF
daemon off;
$([ "$(id -u)" = 0 ] && echo "user root;")
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location $APP {
      fastcgi_pass unix:$RUN/mono.sock;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
fastcgi-mono-server4 --applications="$APP:$SITE" --socket=unix --filename="$RUN/mono.sock" &
nginx -c "$RUN/nginx.conf" &
echo "Serving http://127.0.0.1:$PORT${APP%/}/ (Ctrl-C stops)"
wait
