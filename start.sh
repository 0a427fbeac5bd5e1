#!/usr/bin/env bash
# Starts ezWebReports on this machine: MariaDB (if it is not running), the application database
# (from db/schema.sql, if it is missing), the build, and src/ served by fastcgi-mono-server4 behind
# nginx on 127.0.0.1:$PORT.  "./start.sh stop" stops what it started.
# Settings: PORT (8080), DB (ezwebreports, as in src/Web.config), WEBROOT (src), RUNDIR (.run),
# NOBUILD=1 skips the build, HTPASSWD=file puts nginx's basic logon in front (Windows-integrated logon).
set -eu
top=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
DB=${DB:-ezwebreports}
WEBROOT=$(cd "${WEBROOT:-$top/src}" && pwd)
RUNDIR=${RUNDIR:-$top/.run}
mkdir -p "$RUNDIR"
RUNDIR=$(cd "$RUNDIR" && pwd)

stop() {
  for f in "$RUNDIR/nginx.pid" "$RUNDIR/fastcgi.pid"; do
    [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true
    rm -f "$f"
  done
}
if [ "${1:-}" = stop ]; then stop; exit 0; fi
stop

# MariaDB, with backslashes as ordinary characters in string literals, as the program's SQL expects
if ! mysqladmin -uroot status >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi
mysql -uroot <<SQL
SET GLOBAL sql_mode = 'STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION,NO_BACKSLASH_ESCAPES';
CREATE USER IF NOT EXISTS 'ezwebreports'@'localhost' IDENTIFIED BY 'ezwebreports';
CREATE USER IF NOT EXISTS 'ezwebreports'@'127.0.0.1' IDENTIFIED BY 'ezwebreports';
GRANT ALL ON \`ezwebreports%\`.* TO 'ezwebreports'@'localhost';
GRANT ALL ON \`ezwebreports%\`.* TO 'ezwebreports'@'127.0.0.1';
SQL
if [ -z "$(mysql -uroot -N -e "SHOW DATABASES LIKE '$DB'")" ]; then
  mysql -uroot -e "CREATE DATABASE \`$DB\` CHARACTER SET utf8mb4"
  mysql -uroot "$DB" < "$top/db/schema.sql"
fi

if [ -z "${NOBUILD:-}" ]; then
  dotnet build "$top/src/ezWebReports.vbproj" -nologo -v q -clp:"ErrorsOnly;NoSummary"
fi
mkdir -p "$WEBROOT/TEMP"

FCGI_PORT=$((PORT + 1000))
auth=""
if [ -n "${HTPASSWD:-}" ]; then
  auth="auth_basic \"ezWebReports\"; auth_basic_user_file $(cd "$(dirname "$HTPASSWD")" && pwd)/$(basename "$HTPASSWD");"
fi
cat > "$RUNDIR/nginx.conf" <<CONF
worker_processes 1;
pid $RUNDIR/nginx.pid;
error_log $RUNDIR/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $RUNDIR/body; proxy_temp_path $RUNDIR/proxy; fastcgi_temp_path $RUNDIR/fastcgi;
  uwsgi_temp_path $RUNDIR/uwsgi; scgi_temp_path $RUNDIR/scgi;
  include /etc/nginx/mime.types;
  server {
    listen 127.0.0.1:$PORT;
    root $WEBROOT;
    index Logon.aspx;
    $auth
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param LOGON_USER \$remote_user;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      fastcgi_read_timeout 300;
    }
  }
}
CONF

MONO_IOMAP=all setsid fastcgi-mono-server4 "/applications=/:$WEBROOT/" "/socket=tcp:127.0.0.1:$FCGI_PORT" \
  > "$RUNDIR/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$RUNDIR/fastcgi.pid"
nginx -c "$RUNDIR/nginx.conf"

for i in $(seq 1 60); do
  (exec 3<>"/dev/tcp/127.0.0.1/$FCGI_PORT") 2>/dev/null && break
  sleep 1
done
[ -n "$auth" ] || curl -s -o /dev/null "http://127.0.0.1:$PORT/Logon.aspx" || true
echo "ezWebReports is running at http://127.0.0.1:$PORT/Logon.aspx (stop it with: $0 stop)"
