#!/usr/bin/env bash
# Starts PostgreSQL and the SQL Server stand-in (stubs/SqlServer) on the port that Erp.config names.
#   services.sh DB [fresh]   start them on PostgreSQL database DB (fresh: drop it first)
#   services.sh stop         stop the stand-in
set -uo pipefail
cd "$(dirname "$0")/.."
pidfile=/tmp/erp-sqlserver.pid
if [ "${1:-}" = stop ]; then
  [ -f $pidfile ] && kill "$(cat $pidfile)" 2>/dev/null; rm -f $pidfile; exit 0
fi
db=${1:-erp}
port=$(sed -nE 's/.*Data Source=[^,]*,([0-9]+).*/\1/p' 027_Erp/src/Erp.config | head -1)

ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q . || pg_createcluster "$ver" main >/dev/null
cl=$(pg_lsclusters -h | head -1 | awk '{print $1" "$2}')
pg_ctlcluster $cl start 2>/dev/null || true
for i in $(seq 30); do su postgres -c "psql -qAtc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done
su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\"" >/dev/null || exit 1
[ "${2:-}" = fresh ] && su postgres -c "dropdb --if-exists $db" >/dev/null

[ -f $pidfile ] && kill "$(cat $pidfile)" 2>/dev/null
[ -f stubs/SqlServer/bin/Debug/SqlServer.dll ] || dotnet build stubs/SqlServer/SqlServer.vbproj -v q -nologo >/dev/null || exit 1
nohup dotnet stubs/SqlServer/bin/Debug/SqlServer.dll "$port" \
  "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres;Database=$db" database/Erp.sql \
  >/tmp/erp-sqlserver.log 2>&1 &
echo $! > $pidfile
for i in $(seq 120); do
  (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
  kill -0 "$(cat $pidfile)" 2>/dev/null || break
  sleep 1
done
echo "the SQL Server stand-in did not start:"; cat /tmp/erp-sqlserver.log; exit 1
