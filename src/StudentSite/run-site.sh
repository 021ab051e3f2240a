#!/usr/bin/env bash
# Starts the student registration site on http://127.0.0.1:PORT/ (default 8090): Mono's
# fastcgi-mono-server4 runs the site, nginx serves it and refuses /bin and /App_Data.
# The database App_Data/Database1.sqlite is made from App_Data/schema.sql when it is missing.
# Usage: run-site.sh [PORT]      run-site.sh stop [PORT]
set -e
cd "$(dirname "$0")"
SITE=$(pwd)
if [ "${1:-}" = stop ]; then
  RUN=/tmp/studentsite-${2:-8090}
  kill "$(cat "$RUN/nginx.pid")" "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
  exit 0
fi
PORT=${1:-8090}
FCGI=$((PORT + 1))
RUN=/tmp/studentsite-$PORT
mkdir -p "$RUN"
[ -f App_Data/Database1.sqlite ] || sqlite3 App_Data/Database1.sqlite < App_Data/schema.sql
USER_LINE=""
[ "$(id -u)" = 0 ] && USER_LINE="user root;"
cat > "$RUN/nginx.conf" <<EOF
$USER_LINE
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events { worker_connections 64; }
http {
  access_log $RUN/access.log;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location ~* ^/(bin|app_data)(/|\$) { return 403; }
    location / {
      fastcgi_pass 127.0.0.1:$FCGI;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FCGI > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf" -p "$RUN"
echo "site on http://127.0.0.1:$PORT/ (stop: $0 stop $PORT)"
