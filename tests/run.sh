#!/bin/bash
# Builds TELRIREL and its tests and runs them under Mono in a virtual X display. Needs the database
# of setup/startdb.sh (with tests/testdb.sql) and /BRAVITRO_NET/BRAVITRO_NET.ini from setup/.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/TELRIREL.Tests/TELRIREL.Tests.vbproj -nologo -v q -clp:ErrorsOnly
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net4*/ | tail -1)
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono --debug "$RUNNER/xunit.console.exe" \
  tests/TELRIREL.Tests/bin/Debug/net48/TELRIREL.Tests.dll -parallel none -noshadow "$@"
