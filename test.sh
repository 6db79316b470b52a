#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under Mono on a virtual display, with the
# database stand-in up.
set -eo pipefail
cd "$(dirname "$0")"
dotnet build Practice.slnx -nologo -v q
bash stubs/SqlServer/start.sh
export MONO_IOMAP=all
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  $(ls 0*/tests/bin/Debug/net48/*.Tests.dll 0*/tests/bin/Debug/net48/*.Tests.exe 2>/dev/null) -noshadow -parallel none | tee /tmp/xunit.log
awk -F'[:,]' '/Total: /{t+=$2; f+=$6+$4; s+=$8} END{print t-f-s " passed, " f " failed, " s " skipped"}' /tmp/xunit.log
