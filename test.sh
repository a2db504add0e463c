#!/usr/bin/env bash
# Builds the library, the stand-ins and the tests, starts the SQL Server stand-in (stubs/SqlServer) on a
# free loopback port with src/Schema.sql, runs the tests against it under Mono and Xvfb, stops it, and
# ends with a line "N passed, N failed". Exits non-zero when a build or a test fails.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build stubs/SqlServer -c Release -v q -nologo || exit 1
dotnet build tests/Logic.Tests -c Release -v q -nologo || exit 1

. ./standin.sh
start_standin || exit 1
export LOGIC_TEST_CONNECTION="$STANDIN_CONNECTION"

runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
rm -f results.xml
xvfb-run -a mono "$runner" tests/Logic.Tests/bin/Release/net48/Logic.Tests.dll -xml results.xml -parallel none -noshadow
status=$?
stop_standin

passed=$(grep -o 'passed="[0-9]*"' results.xml 2>/dev/null | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' results.xml 2>/dev/null | head -1 | tr -dc 0-9)
echo "${passed:-0} passed, ${failed:-0} failed"
[ -n "$passed" ] && [ "$status" = 0 ] && [ "${failed:-1}" = 0 ]
