#!/usr/bin/env bash
# bash site.sh test   installs what is missing, builds, starts PostgreSQL and the site afresh, runs the tests
# bash site.sh start  installs what is missing, builds, starts PostgreSQL and the site, prints the address
# Settings: SITE_PORT (8080), FASTCGI_PORT (9000). PostgreSQL listens on its usual port 5432, which Web.config and tests/App.config name.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
SITE_PORT=${SITE_PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
RUN=${TMPDIR:-/tmp}/pharmacy-site
export PGPASSWORD=pharmacy MONO_IOMAP=all

install() {
  if ! command -v mono >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-fastcgi-server4 nginx postgresql >/dev/null
  fi
  (cd src && npm install --no-audit --no-fund --silent)
}

build() {
  dotnet build src/App.vbproj -nologo -v q
}

database() {  # $1 = fresh: load the schema and sample data again
  service postgresql start >/dev/null
  until su postgres -c "psql -qtAc 'SELECT 1'" >/dev/null 2>&1; do sleep 1; done
  if [ -z "$(su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname = 'pharmacy'\"")" ]; then
    su postgres -c "psql -qc \"CREATE ROLE pharmacy LOGIN PASSWORD 'pharmacy'\""
  fi
  if [ -z "$(su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname = 'pharmacy'\"")" ]; then
    su postgres -c "psql -qc 'CREATE DATABASE pharmacy OWNER pharmacy'"
    set -- fresh
  fi
  if [ "${1:-}" = fresh ]; then
    psql -q -h 127.0.0.1 -U pharmacy -d pharmacy -v ON_ERROR_STOP=1 -f db/pharmacy.sql 2>&1 | grep -v NOTICE || true
  fi
}

site() {  # (re)starts fastcgi-mono-server4 on the built site, and nginx in front of it
  mkdir -p "$RUN"
  pkill -f "fastcgi-mono-server4.exe .*/socket=tcp:127.0.0.1:$FASTCGI_PORT" || true
  pkill -f "nginx -c $RUN/nginx.conf" || true
  sleep 1
  nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" >"$RUN/fastcgi.log" 2>&1 &
  cat >"$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN; fastcgi_temp_path $RUN; proxy_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
  server {
    listen 127.0.0.1:$SITE_PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
    }
  }
}
CONF
  nginx -c "$RUN/nginx.conf"
  for _ in $(seq 1 60); do
    curl -s -o /dev/null "http://127.0.0.1:$SITE_PORT/SignIn.axd" && return 0
    sleep 2
  done
  echo "the site did not start; see $RUN/fastcgi.log" >&2
  return 1
}

case "${1:-}" in
  test)
    install; build; database fresh; site
    export SITE_URL="http://127.0.0.1:$SITE_PORT/"
    set +e
    dotnet test tests/Tests.vbproj -nologo 2>&1 | tee "$RUN/test.log"
    status=${PIPESTATUS[0]}
    set -e
    passed=$(grep -oE 'Passed: +[0-9]+' "$RUN/test.log" | grep -oE '[0-9]+' | tail -1)
    failed=$(grep -oE 'Failed: +[0-9]+' "$RUN/test.log" | grep -oE '[0-9]+' | tail -1)
    echo "${passed:-0} passed, ${failed:-0} failed"
    exit "$status" ;;
  start)
    install; build; database; site
    echo "Open http://127.0.0.1:$SITE_PORT/StoreReturnDirect.aspx" ;;
  *)
    echo "usage: bash site.sh test|start" >&2; exit 2 ;;
esac
