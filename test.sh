#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under Mono, CText's without a display and the
# others on a virtual one, with the database stand-in up.
set -eo pipefail
cd "$(dirname "$0")"
dotnet build Practice.slnx -nologo -v q
bash stubs/SqlServer/start.sh
export MONO_IOMAP=all
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# CText reports its errors in a message box: without a display that fails its tests, and stops here, instead of
# waiting.
env -u DISPLAY mono "$runner" 001_CText/tests/bin/Debug/net48/CText.Tests.dll -noshadow -parallel none | tee /tmp/xunit.log
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" \
  $(ls 0*/tests/bin/Debug/net48/*.Tests.dll 0*/tests/bin/Debug/net48/*.Tests.exe 2>/dev/null | grep -v CText) -noshadow -parallel none | tee -a /tmp/xunit.log
awk -F'[:,]' '/Total: /{t+=$2; f+=$6+$4; s+=$8} END{print t-f-s " passed, " f " failed, " s " skipped"}' /tmp/xunit.log
