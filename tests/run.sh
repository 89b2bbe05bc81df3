#!/usr/bin/env bash
# Builds everything, then runs all tests under Mono and Xvfb, one test at a time (the windows share
# one UI thread). Extra arguments go to the xunit console runner (e.g. -class NAME).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build TORTERIOCBox.sln -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
results="$(mktemp -d)/results.xml"
export MONO_IOMAP=all
status=0
timeout 1800 xvfb-run -a -s "-screen 0 1600x1000x24" mono "$runner" tests/TORTERIOCBox.Tests/bin/Debug/net48/TORTERIOCBox.Tests.dll \
  -parallel none -noshadow -xml "$results" "$@" || status=$?
count() { grep -o "<assembly [^>]* $1=\"[0-9]*\"" "$results" | grep -o "$1=\"[0-9]*\"" | grep -o "[0-9]*" || echo 0; }
total=$(count total); passed=$(count passed); failed=$(count failed)
echo "$passed passed, $failed failed"
[ "$status" -eq 0 ] && [ "$total" -gt 0 ] && [ "$failed" -eq 0 ]
