#!/usr/bin/env bash
# Builds every project of Systems.sln, starts what the tests need and runs the tests under mono.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Systems.sln -c Release -nologo -v q || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
mono "$runner" \
  001_IBMWMQ/tests/bin/Release/net48/IBM.WMQ.Tests.dll \
  -noshadow -parallel none
