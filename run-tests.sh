#!/usr/bin/env bash
# Builds both programs (and, through their references, everything under stubs/), then runs every
# test project under Mono, with a display from Xvfb for the Windows Forms tests.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
tests=(001_GaldeLioAutoLogon2/tests/GaldeLioAutoLogon2.Tests.vbproj 002_GaldeLioBootStuff6/tests/GaldeLioBootStuff6.Tests.vbproj)
for project in "${tests[@]}"; do
  dotnet build "$project" -nologo -v q
done
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
dlls=()
for project in "${tests[@]}"; do
  dlls+=("$(dirname "$project")/bin/Debug/net48/$(basename "$project" .vbproj).dll")
done
status=0
xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" "${dlls[@]}" -noshadow -parallel none | tee /tmp/xunit-output.txt || status=$?
awk '/Total:/ { gsub(",", ""); for (i = 1; i <= NF; i++) { if ($i == "Total:") t += $(i+1); if ($i == "Failed:" || $i == "Errors:") f += $(i+1) } }
     END { print "tests: " t - f " passed, " f " failed" }' /tmp/xunit-output.txt
exit $status
