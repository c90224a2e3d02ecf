#!/usr/bin/env bash
# Builds the add-on, the stand-ins and the tests, then runs the tests under Mono (with a virtual display).
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Avatax.Tests.vbproj -v q -nologo || exit 1
export MONO_IOMAP=all
out=$(mktemp)
runner=$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
xvfb-run -a mono "$runner" tests/bin/Debug/Avatax.Tests.dll -noappdomain -parallel none "$@" | tee "$out"
rc=${PIPESTATUS[0]}
awk '/Total:/ { for (i = 1; i <= NF; i++) { if ($i == "Total:") t = $(i+1); if ($i == "Failed:") f = $(i+1) } } END { gsub(",", "", t); gsub(",", "", f); print (t - f) " passed, " f " failed" }' "$out"
exit $rc
