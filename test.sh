#!/usr/bin/env bash
# Builds every project of Systems.sln, starts what the tests need (the queue manager stand-in as QM1
# on port 1414 and QM2 on 1415), runs the tests under mono and stops the stand-ins.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Systems.sln -c Release -nologo -v q || exit 1

pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
wait_port() { for _ in $(seq 100); do (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 0.2; done; echo "port $1 did not open"; exit 1; }
qm=stubs/QueueManager/bin/Release/net10.0/QueueManager.dll
dotnet $qm QM1 1414 & pids+=($!)
dotnet $qm QM2 1415 & pids+=($!)
wait_port 1414; wait_port 1415

runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
mono "$runner" \
  001_IBMWMQ/tests/bin/Release/net48/IBM.WMQ.Tests.dll \
  003_runmqdnm/tests/bin/Release/net48/runmqdnm.Tests.dll \
  004_IBMWMQNmqi/tests/bin/Release/net48/WmqDotnetXAMonitor.Tests.dll \
  -noshadow -parallel none
