#!/usr/bin/env bash
# Starts the ToolSaver database that the program's app.config names: PostgreSQL (Debian's cluster),
# the role and database with the schema loaded, and the SQL Server stand-in on 127.0.0.1,51433.
# "fresh" drops and recreates the database first (CI does). Leaves the stand-in running and prints
# "STANDIN_PID=<pid>" (nothing when one already listens); "PGSTARTED=1" when it started PostgreSQL.
set -u
cd "$(dirname "$0")/../.."
SUDO=; [ "$(id -u)" = 0 ] || SUDO=sudo
asPG() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else sudo -u postgres "$@"; fi; }
PGV=$(ls /usr/lib/postgresql | sort -n | tail -1)
$SUDO pg_ctlcluster "$PGV" main status >/dev/null 2>&1 || { $SUDO pg_ctlcluster "$PGV" main start >&2 && echo PGSTARTED=1; } || exit 1
PGPORT=$(pg_lsclusters -h | awk -v v="$PGV" '$1==v && $2=="main" {print $3}')
[ "${1:-}" = fresh ] && { (cd / && asPG psql -q -p "$PGPORT" -c 'DROP DATABASE IF EXISTS "ToolSaver" WITH (FORCE)') || exit 1; }
STANDIN="dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll"
dotnet build stubs/SqlServerStandIn -v q -nologo >/dev/null || exit 1
if ! (cd / && asPG psql -p "$PGPORT" -tAc "SELECT 1 FROM pg_database WHERE datname = 'ToolSaver'") | grep -q 1; then
  (cd / && asPG psql -q -p "$PGPORT" -c "DO \$\$BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'RFID_SVC') THEN CREATE ROLE \"RFID_SVC\" LOGIN PASSWORD 'ToolSaver-dev'; END IF; END\$\$" -c 'CREATE DATABASE "ToolSaver" OWNER "RFID_SVC"') || exit 1
  $STANDIN --load 003_R1732QualaTro/src/ToolSaver.sql \
    --postgres "Host=127.0.0.1;Port=$PGPORT;Username=RFID_SVC;Password=ToolSaver-dev;Database=ToolSaver" >/dev/null || exit 1
fi
(echo >/dev/tcp/127.0.0.1/51433) 2>/dev/null && exit 0
$STANDIN --port 51433 --postgres "Host=127.0.0.1;Port=$PGPORT" >/dev/null & echo "STANDIN_PID=$!"
for i in $(seq 60); do (echo >/dev/tcp/127.0.0.1/51433) 2>/dev/null && exit 0; sleep 0.5; done
exit 1
