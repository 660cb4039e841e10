#!/usr/bin/env bash
# Builds the stand-ins, TsConnectorGUI.exe and its tests, then runs every test under Xvfb.
set -eo pipefail
cd "$(dirname "$0")/.."
make -C stubs
dotnet build tests/TsConnector.Tests
out=tests/TsConnector.Tests/bin/Debug/net48
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
cp "$packages"/xunit.runner.console/2.9.3/tools/net48/* "$out"/
export PATH="$PWD/stubs/bin:$PATH" LD_LIBRARY_PATH="$PWD/stubs/bin" FC_LANG=ja LANG=C.UTF-8 MONO_IOMAP=all
set +e
xvfb-run -a mono "$out"/xunit.console.exe "$out"/TsConnector.Tests.dll -parallel none -noshadow "$@" | tee "$out"/result.txt
rc=${PIPESTATUS[0]}
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$out"/result.txt | tail -1)
read -r total errors failed skipped <<<"$(echo "$summary" | tr -dc '0-9 ' | tr -s ' ')"
echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed"
[ -n "$summary" ] && [ "$rc" = 0 ]
