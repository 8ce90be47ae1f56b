#!/bin/bash
# Starts and stops the SQL Server stand-in (stubs/SqlServer, which hands every statement on to PostgreSQL)
# and the throw-away PostgreSQL cluster behind it. Build the stand-in first:
#   dotnet build stubs/SqlServer && stubs/SqlServer/db.sh start     ...     stubs/SqlServer/db.sh stop
# SQLSERVER_PORT (1433), PGPORT (54329) and SQLSERVER_DATA (/tmp/lorroza-sqlserver) may be set.
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${SQLSERVER_DATA:-/tmp/lorroza-sqlserver}
port=${SQLSERVER_PORT:-1433}
pgport=${PGPORT:-54329}
bin=/usr/lib/postgresql/15/bin
as_pg() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/sh -c "$*"; else sh -c "$*"; fi; }
case "$1" in
start)
  mkdir -p "$data"
  if [ ! -f "$data/pg/PG_VERSION" ]; then
    mkdir -p "$data/pg"; [ "$(id -u)" = 0 ] && chown postgres "$data/pg"
    as_pg "$bin/initdb -D $data/pg -U postgres -A trust -E UTF8 >/dev/null"
  fi
  as_pg "$bin/pg_ctl -D $data/pg -o '-h 127.0.0.1 -p $pgport -k /tmp' -l $data/pg/log -w start >/dev/null"
  exe=$(ls "$here"/bin/*/net48/SqlServer.exe | head -1)
  nohup mono "$exe" --port "$port" --pg "Host=127.0.0.1;Port=$pgport;Username=postgres" >"$data/stand-in.log" 2>&1 &
  echo $! >"$data/stand-in.pid"
  for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0; sleep 0.2; done
  echo "SQL Server stand-in did not start; see $data/stand-in.log" >&2; exit 1 ;;
stop)
  [ -f "$data/stand-in.pid" ] && kill "$(cat "$data/stand-in.pid")" 2>/dev/null; rm -f "$data/stand-in.pid"
  as_pg "$bin/pg_ctl -D $data/pg -m fast -w stop >/dev/null" || true ;;
*) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
