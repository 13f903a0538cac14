#!/bin/bash
# Starts, afresh, what the library needs on this machine for the tests and the example:
# PostgreSQL (as the postgres user, on port FINWS_PG_PORT, default 55432) with db/schema.sql loaded
# into a new database finws, the SQL Server stand-in and the bank's web-service stand-in.
set -e
cd "$(dirname "$0")/.."
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
PGPORT=${FINWS_PG_PORT:-55432}
PGDATA=/tmp/finws-pgdata
RUN=/tmp/finws-run
mkdir -p "$RUN"
as_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

if [ ! -f "$PGDATA/PG_VERSION" ]; then
    mkdir -p "$PGDATA"
    [ "$(id -u)" = 0 ] && chown postgres "$PGDATA"
    as_postgres "$PGBIN/initdb" -D "$PGDATA" -A trust -U postgres >/dev/null
fi
if ! as_postgres "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
    as_postgres "$PGBIN/pg_ctl" -D "$PGDATA" -l "$PGDATA/server.log" -w \
        -o "-p $PGPORT -k /tmp -c listen_addresses=localhost" start >/dev/null
fi
PSQL="$PGBIN/psql -h localhost -p $PGPORT -U postgres -v ON_ERROR_STOP=1 -q"
$PSQL -d postgres -c "DROP DATABASE IF EXISTS finws WITH (FORCE)" -c "CREATE DATABASE finws"
$PSQL -d finws -f db/schema.sql

export FINWS_PG_CONNECTION=${FINWS_PG_CONNECTION:-"Host=localhost;Port=$PGPORT;Username=postgres;Database=finws"}
for standin in SqlServerStandIn FinacleStandIn; do
    [ -f "$RUN/$standin.pid" ] && kill "$(cat "$RUN/$standin.pid")" 2>/dev/null || true
    dotnet build "stubs/$standin" -c Release -o "$RUN/$standin" -v q -nologo >/dev/null
    setsid nohup dotnet "$RUN/$standin/$standin.dll" >"$RUN/$standin.log" 2>&1 &
    echo $! >"$RUN/$standin.pid"
done
url=${FINWS_SERVICE_URL:-http://localhost:18080/finws/}; port=${url##*:}
for port in ${FINWS_TDS_PORT:-14330} ${port%%/*}; do
    for i in $(seq 100); do (echo >"/dev/tcp/localhost/$port") 2>/dev/null && break; sleep 0.2; done
done
echo "Started PostgreSQL on $PGPORT and the stand-ins (logs in $RUN)"
