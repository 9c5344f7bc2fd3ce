#!/usr/bin/env bash
# Builds the solution (src, stubs, example, tests), then runs the xunit tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build ObtazaConnectFranchiseDTS.slnx -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
LANG=en_GB.UTF-8 DTS_UNATTENDED=1 MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/DTSTests.dll -noshadow | tee /tmp/dts-tests.log
status=${PIPESTATUS[0]}
set -e
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' /tmp/dts-tests.log | tail -1 |
  while read -r total errors failed skipped; do echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; done
exit "$status"
