#!/bin/bash
# Builds and starts the whole site: PostgreSQL, the SQL Server stand-in (loading the schema into a
# fresh database), the local SMTP server, the SMS gateway stand-in, fastcgi-mono-server4 and nginx.
#   ./start.sh          build, (re)start everything, print the address
#   ./start.sh stop     stop what an earlier run started (by the pids it recorded)
# Run state, logs and the database live in .run/ (not tracked).
set -e
ROOT="$(cd "$(dirname "$0")" && pwd)"
RUN="$ROOT/.run"
SITE="$ROOT/002_VelroLor/src"
PGPORT=5433
SQLPORT=1433
PGCONN="Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=velrolor"
export MONO_IOMAP=all MONO_ASPNET_WEBCONFIG_CACHESIZE=2000
mkdir -p "$RUN"

asuser() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
pgbin() { echo "/usr/lib/postgresql/$(ls /usr/lib/postgresql | sort -n | tail -1)/bin/$1"; }

stop_all() {
  for f in nginx fastcgi sms smtp sqlserver; do
    if [ -f "$RUN/$f.pid" ]; then
      pid=$(cat "$RUN/$f.pid")
      kill "$pid" 2>/dev/null && for i in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
      kill -9 "$pid" 2>/dev/null || true
      rm -f "$RUN/$f.pid"
    fi
  done
  if [ -f "$RUN/pgdata/postmaster.pid" ]; then asuser "$(pgbin pg_ctl)" -D "$RUN/pgdata" -m fast -w stop >/dev/null || true; fi
}

waitport() { for i in $(seq 150); do (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.2; done; echo "port $1 did not open" >&2; return 1; }

if [ "$1" = stop ]; then stop_all; exit 0; fi
stop_all
"$ROOT/build.sh"

# PostgreSQL, behind the SQL Server stand-in
if [ ! -f "$RUN/pgdata/PG_VERSION" ]; then
  mkdir -p "$RUN/pgdata"; [ "$(id -u)" = 0 ] && chown postgres "$RUN/pgdata"
  asuser "$(pgbin initdb)" -D "$RUN/pgdata" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >"$RUN/initdb.log"
fi
[ "$(id -u)" = 0 ] && chown postgres "$RUN"
asuser "$(pgbin pg_ctl)" -D "$RUN/pgdata" -l "$RUN/postgres.log" -w \
  -o "-p $PGPORT -k $RUN -c listen_addresses=127.0.0.1 -c max_connections=300" start >/dev/null
SQLSERVER="$ROOT/stubs/SqlServer/bin/SqlServer.dll"
if [ -f "$SQLSERVER" ]; then
  if ! "$(pgbin psql)" -h 127.0.0.1 -p $PGPORT -U postgres -Atc "select 1 from pg_database where datname='velrolor'" postgres | grep -q 1; then
    "$(pgbin createdb)" -h 127.0.0.1 -p $PGPORT -U postgres velrolor
    dotnet "$SQLSERVER" --pg "$PGCONN" --load "$ROOT/002_VelroLor/db/VelroLor.sql"
  fi
  nohup dotnet "$SQLSERVER" --pg "$PGCONN" --port $SQLPORT >"$RUN/sqlserver.log" 2>&1 & echo $! >"$RUN/sqlserver.pid"
  waitport $SQLPORT
fi

# Local mail server (prints each message it takes) and the SMS gateway stand-in
nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 >"$RUN/mail.log" 2>&1 & echo $! >"$RUN/smtp.pid"
SMS="$ROOT/stubs/SmsGateway/bin/SmsGateway.dll"
if [ -f "$SMS" ]; then
  nohup dotnet "$SMS" --port 8025 --log "$RUN/sms.log" >"$RUN/sms.out" 2>&1 & echo $! >"$RUN/sms.pid"
fi

# ASP.NET under Mono; VB markup is compiled by stubs/vbnc
PATH="$ROOT/stubs/vbnc:$PATH" nohup fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:9000 \
  >"$RUN/fastcgi.log" 2>&1 & echo $! >"$RUN/fastcgi.pid"
mkdir -p "$RUN/nginx"
# IIS finds a file or folder whatever the case of the link: nginx maps each path under the web root,
# looked up in lower case, to its own name (names that differ only in case are left as they are), and
# the folders of a path to theirs, deepest first, for files written later (uploads, whose folder is made here)
mkdir -p "$SITE/$(sed -n 's/.*key="UpFolder" value="\([^"]*\)".*/\1/p' "$SITE/web.config")"
(cd "$SITE" && find . \( -path ./bin -o -path ./obj \) -prune -o -mindepth 1 \( -type d -printf '/%P\n/%P/\n' -o -printf '/%P\n' \)) |
  awk '{ k = tolower($0); n[k]++; v[k] = $0 } END { for (k in n) if (n[k] == 1) printf "  \"%s\" \"%s\";\n", k, v[k] }' >"$RUN/nginx/paths.map"
(cd "$SITE" && find . \( -path ./bin -o -path ./obj \) -prune -o -mindepth 1 -type d -printf '%P\n') | sort -r |
  awk '{ printf "  \"~*^/%s(/.*)$\" \"/%s$1\";\n", tolower($0), $0 }' >>"$RUN/nginx/paths.map"
cat >"$RUN/nginx.conf" <<EOF
worker_processes 1;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
daemon off;
events { worker_connections 256; }
http {
  access_log $RUN/nginx/access.log;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  client_max_body_size 10m;
  map_hash_bucket_size 256;
  map \$uri \$site_uri {
    default \$uri;
    include $RUN/nginx/paths.map;
  }
  server {
    listen 127.0.0.1:8080;
    root $SITE;
    charset gb2312;
    if (\$site_uri != \$uri) { rewrite ^ \$site_uri; }
    location / {
      index index.aspx Index.aspx default.aspx;
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF
nohup nginx -c "$RUN/nginx.conf" >"$RUN/nginx.out" 2>&1 & echo $! >"$RUN/nginx.pid"
waitport 9000; waitport 8080
# The first drawing in a fresh Mono process must not run on several threads at once (libgdiplus then
# draws empty boxes until a restart): draw one captcha before anything else reaches the site.
/usr/bin/python3 -c 'import urllib.request; urllib.request.urlopen("http://127.0.0.1:8080/GetCode.aspx", timeout=300).read()'
echo "VelroLor is running at http://127.0.0.1:8080/ (admin: http://127.0.0.1:8080/Admin/Admin_Login.aspx)"
