#!/usr/bin/env bash
# Builds the web application, the stand-ins and the tests, then runs the tests under mono.
# Tests that post to the pages need the server started first (bash server/start.sh).
set -uo pipefail
cd "$(dirname "$0")/.."
# The site is built on its own first, as the start command builds it, so that a running server's
# bin/ is left as it is when nothing changed.
dotnet build site/SOLMEREN.vbproj -nologo -v quiet -clp:ErrorsOnly || exit 1
dotnet build tests/Tests.vbproj -nologo -v quiet -clp:ErrorsOnly -p:BuildProjectReferences=false || exit 1
export MONO_IOMAP=all
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Tests.dll -noshadow "$@" | tee /tmp/solmeren-tests.out
rc=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \2 \3/p' /tmp/solmeren-tests.out | tail -1 |
  while read -r total errors failed; do echo "$((total - errors - failed)) passed, $((errors + failed)) failed"; done
exit $rc
