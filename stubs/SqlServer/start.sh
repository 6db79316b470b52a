#!/usr/bin/env bash
# Brings the database side up (idempotent, run as root): starts PostgreSQL 15, lets the role "practice" in over
# the local socket, creates the role and the databases medfasop (practice) and tarmed (tariff) from db/ when
# missing or changed, then builds and starts the SQL Server stand-in (this folder) on 127.0.0.1:$SQLSERVER_PORT (default
# 14330) unless it already answers there, and waits until it does.
set -euo pipefail
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
root=$(cd "$here/../.." && pwd)
port=${SQLSERVER_PORT:-14330}
log=/tmp/sqlserver-stand-in-$port.log
admin() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 "$@"; }
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; }

hba=/etc/postgresql/15/main/pg_hba.conf
if ! grep -q '^local all practice trust' "$hba"; then
  sed -i '1i local all practice trust' "$hba"
  pg_ctlcluster 15 main reload 2>/dev/null || true
fi
pg_lsclusters -h | awk '$1 == 15 && $2 == "main" && $4 == "online" { ok = 1 } END { exit !ok }' || pg_ctlcluster 15 main start

if [ -z "$(admin -tAc "SELECT 1 FROM pg_roles WHERE rolname = 'practice'")" ]; then
  admin -c "CREATE ROLE practice LOGIN SUPERUSER"
fi
admin -c "ALTER ROLE practice SET search_path = dbo, public" -c "ALTER ROLE practice SET datestyle = 'ISO, MDY'"

for db in medfasop tarmed; do
  file=$root/db/$db.sql
  if [ ! -f "$file" ]; then echo "start.sh: $file missing, database $db not created"; continue; fi
  # The database is made anew whenever its schema file changed since it was loaded.
  sum=$(md5sum <"$file" | cut -c1-32)
  [ "$(admin -tAc "SELECT shobj_description(oid, 'pg_database') FROM pg_database WHERE datname = '$db'")" = "$sum" ] && continue
  admin -c "DROP DATABASE IF EXISTS $db WITH (FORCE)" -c "CREATE DATABASE $db OWNER practice" -c "COMMENT ON DATABASE $db IS '$sum'"
  if ! psql -X -q -v ON_ERROR_STOP=1 -U practice -d "$db" -f "$file" >/dev/null; then
    admin -c "DROP DATABASE $db"
    echo "start.sh: loading $file failed" >&2
    exit 1
  fi
done

if ! answers; then
  dotnet build "$here/SqlServer.csproj" -c Release -v q -nologo >"$log" 2>&1 || { cat "$log" >&2; exit 1; }
  setsid nohup dotnet "$here/bin/Release/net10.0/SqlServer.dll" "$port" >>"$log" 2>&1 </dev/null &
  for _ in $(seq 100); do answers && break; sleep 0.3; done
  answers || { echo "start.sh: the stand-in did not answer on port $port, see $log" >&2; exit 1; }
fi
for db in medfasop tarmed; do
  echo "Data Source=127.0.0.1,$port;Initial Catalog=$db;User ID=sa;Password=sa;Pooling=true"
done
