#!/bin/bash
# Stand-in for SQL Server: sets it all up on a clean machine and starts it.
#   setup.sh [start]  start PostgreSQL 15, create the admin role, the database and schema.sql (idempotent: every run
#                     starts the schema afresh), build the stand-in if needed, start it in the background on the
#                     port of SqlServer.conf (127.0.0.1 only), wait until it listens and print the port.
#   setup.sh stop     stop the stand-in.
set -e
cd "$(dirname "$0")"
conf=SqlServer.conf
get() { sed -n "s/^$1=//p" "$conf" | tr -d '\r'; }
port=$(get ListenPort); pgport=$(get PgPort); db=$(get Database); admin=$(get AdminUser); adminpw=$(get AdminPassword)
pidfile=run/sqlserver.pid
running() { [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; }

if [ "${1:-}" = stop ]; then
  if running; then kill "$(cat "$pidfile")"; fi
  rm -f "$pidfile"
  exit 0
fi

# PostgreSQL 15
if [ ! -x /usr/lib/postgresql/15/bin/postgres ]; then
  apt-get install -y postgresql >/dev/null || { apt-get update >/dev/null && apt-get install -y postgresql >/dev/null; }
fi
pg_ctlcluster 15 main start >/dev/null 2>&1 || true
for i in $(seq 60); do pg_isready -q -h 127.0.0.1 -p "$pgport" && break; sleep 0.5; done
psql_su() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 -p "$pgport" "$@"; }
psql_su -d postgres -v u="$admin" -v p="$adminpw" -v db="$db" <<'SQL'
SELECT format('CREATE ROLE %I', :'u') WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = :'u') \gexec
ALTER ROLE :"u" WITH LOGIN SUPERUSER PASSWORD :'p';
SELECT format('CREATE DATABASE %I', :'db') WHERE NOT EXISTS (SELECT 1 FROM pg_database WHERE datname = :'db') \gexec
SQL
psql_su -d "$db" -c "SET client_min_messages = warning" -f - < schema.sql

# the stand-in
dll=bin/Release/net10.0/SqlServer.dll
if [ ! -f "$dll" ] || [ -n "$(find . -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$dll")" ]; then
  dotnet build -c Release -nologo -v q >/dev/null
fi
mkdir -p run
if ! running; then
  nohup dotnet "$dll" "$conf" > run/sqlserver.log 2>&1 &
  echo $! > "$pidfile"
fi
for i in $(seq 60); do
  (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && { echo "$port"; exit 0; }
  running || break
  sleep 0.5
done
echo "SQL Server stand-in did not start; see $(pwd)/run/sqlserver.log" >&2
exit 1
