#!/usr/bin/env bash
# Starts the webmail back end: builds it if needed, then Mono's FastCGI server for the site folder
# (src/, or the folder named as the first argument) on a loopback TCP socket, and nginx in front
# of it on 127.0.0.1:$PORT (default 8080). Ending this script ends both.
set -eu
cd "$(dirname "$(readlink -f "$0")")"
SITE=$(readlink -f "${1:-src}")
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-$((PORT + 1000))}
RUN=$PWD/.run/$PORT
[ -f src/bin/MEWebmail.dll ] || dotnet build src -nologo -v q
rm -rf "$RUN" && mkdir -p "$RUN"
# Debian's fastcgi_params, but for HTTP_HOST: the site lookups take the Host header as it comes,
# port included.
grep -v HTTP_HOST /etc/nginx/fastcgi_params > "$RUN/fastcgi_params"

cat > "$RUN/nginx.conf" <<CONF
daemon off;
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
      include $RUN/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_param HTTP_HOST \$http_host;
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
    }
  }
}
CONF

trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
trap 'exit 143' TERM INT
fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:$FASTCGI_PORT &
nginx -p "$RUN" -e "$RUN/error.log" -c "$RUN/nginx.conf" &
wait
