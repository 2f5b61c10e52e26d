#!/usr/bin/env bash
# Installs what the site needs, builds it, and starts MariaDB and the site from nothing (data folder,
# database, schema, site) on 127.0.0.1. Running it again restarts both. Prints the site's address.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
run="$root/.run"
web_port=8080 fcgi_port=9000 db_port=3307
mkdir -p "$run"

for tool in fastcgi-mono-server4 nginx mariadbd wkhtmltopdf pdftotext curl; do
  if ! command -v "$tool" >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-fastcgi-server4 nginx-light mariadb-server wkhtmltopdf poppler-utils curl >/dev/null
    break
  fi
done

# jQuery 1.9.0 is not served by npm; 1.9.1 is placed under the name the page links.
jquery="$root/src/jqueryui/js/jquery-1.9.0.js"
if [ ! -s "$jquery" ]; then
  mkdir -p "$(dirname "$jquery")"
  (cd "$run" && npm pack --silent jquery@1.9.1 >/dev/null && tar -xzf jquery-1.9.1.tgz package/jquery.js && mv package/jquery.js "$jquery")
fi

dotnet build "$root/src/App.vbproj" -nologo -v quiet

# Stop what an earlier start left running.
for pidfile in "$run"/*.pid; do
  [ -e "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
for _ in $(seq 50); do
  if ! (exec 3<>/dev/tcp/127.0.0.1/$web_port) 2>/dev/null && ! (exec 3<>/dev/tcp/127.0.0.1/$db_port) 2>/dev/null &&
     ! (exec 3<>/dev/tcp/127.0.0.1/$fcgi_port) 2>/dev/null; then break; fi
  sleep 0.2
done
rm -f "$run"/*.pid

# MariaDB
if [ ! -d "$run/mysql/mysql" ]; then
  mariadb-install-db --user=root --datadir="$run/mysql" >"$run/install-db.log" 2>&1
fi
setsid nohup mariadbd --user=root --datadir="$run/mysql" --socket="$run/mysqld.sock" --port=$db_port \
  --bind-address=127.0.0.1 --pid-file="$run/mariadb.pid" >"$run/mariadb.log" 2>&1 &
for _ in $(seq 100); do
  mariadb-admin --socket="$run/mysqld.sock" -u root ping >/dev/null 2>&1 && break
  sleep 0.2
done
mariadb --socket="$run/mysqld.sock" -u root < "$root/src/App_Data/schema.sql"
mariadb --socket="$run/mysqld.sock" -u root -e \
  "CREATE USER IF NOT EXISTS 'cas'@'127.0.0.1' IDENTIFIED BY 'cas'; GRANT ALL ON cas.* TO 'cas'@'127.0.0.1';"

# The site: Mono's FastCGI server behind nginx.
MONO_IOMAP=all setsid nohup fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:$fcgi_port \
  >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
cat >"$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/nginx-body;
  fastcgi_temp_path $run/nginx-fastcgi;
  server {
    listen 127.0.0.1:$web_port;
    root $root/src;
    location / {
      fastcgi_pass 127.0.0.1:$fcgi_port;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
setsid nohup nginx -c "$run/nginx.conf" >"$run/nginx.log" 2>&1 &

address="http://127.0.0.1:$web_port/Common/PrintPreview.aspx"
for _ in $(seq 150); do
  code=$(curl -s -o /dev/null -w '%{http_code}' "$address?Page=NOSUCH" || true)
  [ "$code" = 302 ] && break
  sleep 0.4
done
[ "$code" = 302 ] || { echo "the site did not answer (last status $code); see $run/fastcgi.log" >&2; exit 1; }
echo "The print preview runs at $address"
