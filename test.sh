#!/usr/bin/env bash
# Builds every project of Systems.sln, starts what the tests need (the queue manager stand-in as QM1
# on port 1414 and QM2 on 1415; PostgreSQL with the edoka database made anew from
# 002_EDKB04/sql/edoka.sql, and the SQL Server stand-in on 1433), runs the tests under mono and stops
# what it started.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Systems.sln -c Release -nologo -v q || exit 1

read -r pgversion pgcluster _ pgstatus _ < <(pg_lsclusters -h | head -1)
if [ "$pgstatus" != online ]; then
  pg_ctlcluster "$pgversion" "$pgcluster" start || exit 1
  pgstarted=1
fi
runuser -u postgres -- psql -qc "create role edoka login password 'edoka'" 2>/dev/null
runuser -u postgres -- psql -qc "create database edoka owner edoka" 2>/dev/null
PGPASSWORD=edoka PGOPTIONS='-c client_min_messages=warning' \
  psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U edoka -d edoka -f 002_EDKB04/sql/edoka.sql || exit 1

pids=()
trap 'kill "${pids[@]}" 2>/dev/null; [ -n "${pgstarted:-}" ] && pg_ctlcluster "$pgversion" "$pgcluster" stop' EXIT
wait_port() { for _ in $(seq 100); do (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 0.2; done; echo "port $1 did not open"; exit 1; }
qm=stubs/QueueManager/bin/Release/net10.0/QueueManager.dll
dotnet $qm QM1 1414 & pids+=($!)
dotnet $qm QM2 1415 & pids+=($!)
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll & pids+=($!)
wait_port 1414; wait_port 1415; wait_port 1433

runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
mono "$runner" \
  001_IBMWMQ/tests/bin/Release/net48/IBM.WMQ.Tests.dll \
  003_runmqdnm/tests/bin/Release/net48/runmqdnm.Tests.dll \
  004_IBMWMQNmqi/tests/bin/Release/net48/WmqDotnetXAMonitor.Tests.dll \
  -noshadow -parallel none
status=$?
# EDKB04 reads its folder from the entry assembly, which a runner's own AppDomain lacks.
mono "$runner" 002_EDKB04/tests/bin/Release/net48/EDKB04.Tests.dll -noshadow -parallel none -noappdomain || status=1
exit $status
