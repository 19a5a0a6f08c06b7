#!/usr/bin/env bash
# Builds the plug-in, its stand-ins, the tests and the example host, then runs the tests under Mono.
set -e
cd "$(dirname "$0")"
P="mono-devel libmono-system-windows-forms4.0-cil libmono-system-xml-linq4.0-cil libgdiplus xvfb xauth"
dpkg -s $P >/dev/null 2>&1 || (apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $P)
dotnet build tests
dotnet build example
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll
