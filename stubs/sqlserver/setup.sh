#!/usr/bin/env bash
# Sets up the SQL Server stand-in: starts the PostgreSQL cluster if it is down, creates the login
# role and a fresh database renrovan000 with the schema renrovan000.sql, and starts the TDS
# listener (Program.cs) in the background on 127.0.0.1.
# Usage: stubs/sqlserver/setup.sh <user> <password> [port, default 1433]
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
user=$1 password=$2 port=${3:-1433}
pg_lsclusters -h | while read -r version cluster _ status _; do
  [ "$status" = online ] || pg_ctlcluster "$version" "$cluster" start
done
as_postgres() { (cd / && runuser -u postgres -- psql -v ON_ERROR_STOP=1 -q "$@"); }
as_postgres -v user="$user" -v password="$password" <<'SQL'
SELECT format('CREATE ROLE %I LOGIN', :'user') WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = :'user') \gexec
ALTER ROLE :"user" WITH LOGIN PASSWORD :'password';
DROP DATABASE IF EXISTS renrovan000 WITH (FORCE);
CREATE DATABASE renrovan000 OWNER :"user";
SQL
PGPASSWORD=$password psql -h 127.0.0.1 -U "$user" -d renrovan000 -v ON_ERROR_STOP=1 -q -f "$here/renrovan000.sql"
if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  dotnet build "$here/SqlServerStandIn.csproj" -c Release -nologo -v q >/dev/null
  nohup dotnet "$here/bin/Release/net10.0/SqlServerStandIn.dll" "$port" >"$here/bin/standin.log" 2>&1 &
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
fi
