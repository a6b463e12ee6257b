#!/usr/bin/env bash
# Builds every project of Systems.sln, starts what the tests need (the queue manager stand-in as QM1
# on port 1414 and QM2 on 1415; PostgreSQL with the edoka database made anew from
# 002_EDKB04/sql/edoka.sql, and the SQL Server stand-in on 1433), runs the tests under mono and stops
# what it started. The starting is start.sh's.
set -u
source "$(dirname "$0")/start.sh"
dotnet build Systems.sln -c Release -nologo -v q || exit 1
start_postgres anew
start_queue_manager QM1 1414
start_queue_manager QM2 1415
start_sql_server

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
