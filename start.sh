#!/usr/bin/env bash
# Builds iProject, starts PostgreSQL, the SQL Server stand-in (stubs/SqlServer) and the site
# (nginx in front of fastcgi-mono-server4), and prints the home page's URL.
#   bash start.sh           start (the database is loaded from db/ when it does not exist yet)
#   bash start.sh --fresh   drop the database and load it again from db/ first
#   bash start.sh --stop    stop the stand-in and the site
# PORT, FCGI_PORT, SQLSERVER_PORT and PGDB move the site, fastcgi, the stand-in and the database (for a second copy).
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run
PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000} PGDB=${PGDB:-iproject}
export SQLSERVER_PORT=${SQLSERVER_PORT:-14330} SQLSERVER_PG="Host=127.0.0.1;Port=5432;Database=$PGDB;Username=iproject;Password=iproject"
export PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all PGPASSWORD=iproject
mkdir -p "$RUN"

stop() {
  for p in sqlserver fastcgi; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
    rm -f "$RUN/$p.pid"
  done
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  sleep 1
}
wait_port() { for _ in $(seq 1 120); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.5; done; echo "port $1 did not open" >&2; return 1; }

stop
[ "${1:-}" = "--stop" ] && exit 0

# PostgreSQL, with the app's role and database
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
wait_port 5432
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='iproject'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE iproject LOGIN SUPERUSER PASSWORD 'iproject'\""
PSQL="psql -h 127.0.0.1 -U iproject -v ON_ERROR_STOP=1 -q"
[ "${1:-}" = "--fresh" ] && $PSQL -d postgres -c "DROP DATABASE IF EXISTS $PGDB WITH (FORCE)"
if ! $PSQL -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname='$PGDB'" | grep -q 1; then
  $PSQL -d postgres -c "CREATE DATABASE $PGDB"
  for f in db/*.sql; do $PSQL -d "$PGDB" -f "$f" >/dev/null; done
fi

# Build: the site's assemblies into web/bin, and the stand-in
dotnet build src/iProject.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build stubs/SqlServer/SqlServer.vbproj -c Release -nologo -v q -clp:ErrorsOnly

# The SQL Server stand-in
setsid nohup dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll >"$RUN/sqlserver.log" 2>&1 < /dev/null &
echo $! >"$RUN/sqlserver.pid"
wait_port "$SQLSERVER_PORT"

# The site: fastcgi-mono-server4 for web/, nginx on 127.0.0.1:$PORT
mkdir -p web/App_Data
setsid nohup fastcgi-mono-server4 /applications=/:"$ROOT/web/" /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fastcgi.log" 2>&1 < /dev/null &
echo $! >"$RUN/fastcgi.pid"
sed -e "s|@RUN@|$RUN|g" -e "s|@ROOT@|$ROOT|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" nginx.conf.in >"$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf"
wait_port "$FCGI_PORT"
curl -s -o /dev/null --max-time 300 -b LoginID=1 "http://127.0.0.1:$PORT/iProject/Pickers/PleaseWait.aspx" || true
echo "iProject is running: http://127.0.0.1:$PORT/iProject/Prjhome.aspx"
