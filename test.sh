#!/usr/bin/env bash
# Builds what build.sh builds and the tests, then runs the tests under Xvfb, which keeps its
# display open between clients (-noreset): without it the first window was now and then refused.
set -euo pipefail
cd "$(dirname "$0")"
./build.sh
dotnet build -nologo -v q -clp:ErrorsOnly tests/Tests.vbproj
export LD_LIBRARY_PATH=$PWD/stubs/dms_nfse
runner=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
estado=0
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/Tests.dll > tests/bin/resultado.txt 2>&1 || estado=$?
cat tests/bin/resultado.txt
awk '/Total: [0-9]+, Errors/ { gsub(",", ""); print $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed" }' tests/bin/resultado.txt
exit "$estado"
