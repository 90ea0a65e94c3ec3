#!/bin/bash
# Builds TELRIREL and its tests and runs them under Mono in a virtual X display. Needs the database
# of setup/startdb.sh (with tests/testdb.sql) and /BRAVITRO_NET/BRAVITRO_NET.ini from setup/.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/TELRIREL.Tests/TELRIREL.Tests.vbproj -nologo -v q -clp:ErrorsOnly
PACKAGES=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER=$(ls -d "$PACKAGES"/xunit.runner.console/2.9.3/tools/net4*/ | tail -1)
set +e
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono --debug "$RUNNER/xunit.console.exe" \
  tests/TELRIREL.Tests/bin/Debug/net48/TELRIREL.Tests.dll -parallel none -noshadow "$@" | tee /tmp/telrirel-tests.log
rc=${PIPESTATUS[0]}
# The runner's totals as one plain closing line.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/telrirel-tests.log |
  while read total errors failed skipped; do echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; done
exit $rc
