#!/usr/bin/env bash
# Builds the relay, the test listener and the tests, then runs the tests under Xvfb in a network
# namespace that has only loopback (there the host name resolves to 127.0.0.1).
set -eu
cd "$(dirname "$0")/.."
dotnet build listener
dotnet build tests
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# -noreset: Xvfb restarting after an early client leaves can refuse Mono's display connection.
unshare -n sh -c "ip link set lo up && xvfb-run -a -s '-screen 0 1280x1024x24 -noreset' mono '$runner' tests/bin/Debug/net48/HTTPDestPrj.Tests.dll -parallel none"
