#!/usr/bin/env bash
# The EMR template screen, as root from a clean checkout:
#   ./run.sh start   installs what is missing, builds, starts PostgreSQL and serves the site at http://127.0.0.1:8080/ until Ctrl-C
#   ./run.sh test    the same, then runs the tests and stops what it started
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
packages="mono-devel mono-fastcgi-server4 nginx-light postgresql libjs-jquery"
dpkg -s $packages >/dev/null 2>&1 || { apt-get update -q; DEBIAN_FRONTEND=noninteractive apt-get install -y -q $packages; }

dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/Login.vbproj -nologo -v q
cp stubs/Login.aspx src/

# PostgreSQL: the role emr and the database emr with src/App_Data/emr.sql; the tests get it new.
read -r pgversion pgcluster _ < <(pg_lsclusters -h)
started_pg=
pg_ctlcluster "$pgversion" "$pgcluster" status >/dev/null || { pg_ctlcluster "$pgversion" "$pgcluster" start; started_pg=1; }
sql() { runuser -u postgres -- psql -qtA -v ON_ERROR_STOP=1 "$@"; }
[ -n "$(sql -c "SELECT 1 FROM pg_roles WHERE rolname = 'emr'")" ] || sql -c "CREATE ROLE emr LOGIN PASSWORD 'emr'"
[ "${1:-}" = test ] && sql -c "DROP DATABASE IF EXISTS emr"
if [ -z "$(sql -c "SELECT 1 FROM pg_database WHERE datname = 'emr'")" ]; then
    sql -c "CREATE DATABASE emr OWNER emr"
    PGPASSWORD=emr psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U emr -d emr -f src/App_Data/emr.sql
fi

stop() {
    nginx -p "$root" -c stubs/nginx.conf -s stop 2>/dev/null || true
    kill "$mono" 2>/dev/null || true
    [ -z "$started_pg" ] || pg_ctlcluster "$pgversion" "$pgcluster" stop
}
fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 >/tmp/emr-mono.log 2>&1 &
mono=$!
trap stop EXIT
nginx -p "$root" -c stubs/nginx.conf
for _ in $(seq 120); do
    curl -sf -o /dev/null http://127.0.0.1:8080/Login.aspx && break
    sleep 1
done

if [ "${1:-}" = test ]; then
    dotnet test tests/EMRTemplate.Tests.vbproj -nologo
else
    echo "Serving; open http://127.0.0.1:8080/EMRTemplate.aspx?Type=10&DoCode=D001 and sign in as D001 (Ctrl-C stops)"
    wait "$mono"
fi
