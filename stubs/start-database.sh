#!/usr/bin/env bash
# Starts what the program's database needs here: PostgreSQL 15 (installed when missing), the
# quavalor database (made and loaded on first start) and the SQL Server stand-in on 127.0.0.1:14330.
# Stop the stand-in with: kill "$(cat stubs/SqlServerStandIn/standin.pid)"
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v pg_ctlcluster >/dev/null || [ ! -d /usr/lib/postgresql/15/bin ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q postgresql-15
fi
pg_ctlcluster 15 main start >/dev/null 2>&1 || pg_ctlcluster 15 main status >/dev/null
su postgres -c "psql -qc \"alter user postgres password 'postgres'\""
export PGPASSWORD=postgres
if [ -z "$(psql -h 127.0.0.1 -U postgres -tAc "select 1 from pg_database where datname = 'quavalor'")" ]; then
    psql -h 127.0.0.1 -U postgres -qc "create database quavalor"
    for script in stubs/SqlServerStandIn/compat.sql stubs/Libraries/corebanking.sql db/schema.sql; do
        psql -h 127.0.0.1 -U postgres -d quavalor -q -v ON_ERROR_STOP=1 -f "$script"
    done
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
    dotnet build stubs/SqlServerStandIn -c Release -v q -nologo >/dev/null
    nohup dotnet stubs/SqlServerStandIn/bin/Release/net10.0/SqlServerStandIn.dll > stubs/SqlServerStandIn/standin.log 2>&1 &
    echo $! > stubs/SqlServerStandIn/standin.pid
    for _ in $(seq 1 60); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 1; done
fi
(exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null
