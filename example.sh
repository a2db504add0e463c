#!/usr/bin/env bash
# Builds and runs the example (example/Program.vb) under Mono against the SQL Server stand-in.
set -u
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -c Release -v q -nologo || exit 1
dotnet build example -c Release -v q -nologo || exit 1
. ./standin.sh
start_standin || exit 1
mono example/bin/Release/net48/Example.exe "$STANDIN_CONNECTION"
status=$?
stop_standin
exit $status
