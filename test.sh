#!/bin/bash
# Builds the site and the tests, starts the site on the test data (serve.sh) and runs the tests (xunit under Mono).
set -e
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q
bash serve.sh tests/data.sql
mono ${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -parallel none
