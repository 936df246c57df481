#!/usr/bin/env bash
# bash run.sh test          installs what is missing, builds everything and runs the tests
# bash run.sh start [user]  the same set-up, then the example host with the plug-in
set -euo pipefail
cd "$(dirname "$0")"
port=1433
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete xvfb xauth postgresql
fi
pg_ctlcluster $(pg_lsclusters -h | awk '{print $1, $2; exit}') start >/dev/null 2>&1 || true
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
DROP DATABASE IF EXISTS dokberechtigung WITH (FORCE);
DROP ROLE IF EXISTS dok;
CREATE ROLE dok LOGIN PASSWORD 'dok';
CREATE DATABASE dokberechtigung OWNER dok;
SQL
export PGPASSWORD=dok
psql -q -h 127.0.0.1 -U dok -d dokberechtigung -v ON_ERROR_STOP=1 -f src/schema.sql
dotnet build -v q -nologo stubs/SqlServer
dotnet build -v q -nologo "$([ "${1:-}" = start ] && echo example || echo tests)"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll $port &
server=$!
trap 'kill $server' EXIT
timeout 60 bash -c "until (: >/dev/tcp/127.0.0.1/$port) 2>/dev/null; do sleep 0.2; done"
connection="Data Source=127.0.0.1,$port;User ID=sa;Password=sa"
if [ "${1:-}" = start ]; then
    psql -q -h 127.0.0.1 -U dok -d dokberechtigung -f example/sample.sql
    $([ -n "${DISPLAY:-}" ] || echo xvfb-run -a) mono example/bin/Debug/net48/Host.exe "${2:-1}" "$connection"
else
    runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
    timeout 900 xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -parallel none
fi
