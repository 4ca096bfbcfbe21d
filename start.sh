#!/bin/bash
# Starts the site: nginx on 127.0.0.1:PORT (8080 when none is given) passing every request over
# FastCGI to mono-fastcgi-server4, which runs src/. Stops both when interrupted or killed.
PORT=${1:-8080}
SITE=$(cd "$(dirname "$0")/src" && pwd)
RUN=$(mktemp -d)
mkdir -p "$SITE/TEMP"
cat > "$RUN/nginx.conf" <<CONF
daemon off;
user root;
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
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$RUN/fastcgi.sock;
    }
  }
}
CONF
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE" /socket=unix:"$RUN/fastcgi.sock" &
FASTCGI=$!
nginx -e "$RUN/error.log" -p "$RUN" -c "$RUN/nginx.conf" &
NGINX=$!
trap 'kill $FASTCGI $NGINX 2>/dev/null; wait; rm -rf "$RUN"' EXIT
trap 'exit 0' INT TERM
echo "StreetMap: http://127.0.0.1:$PORT/Search2.aspx"
wait
