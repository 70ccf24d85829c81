#!/usr/bin/env bash
# Builds and starts the site, runs the tests against it, stops what it started and exits with
# the tests' result.
top=$(cd "$(dirname "$0")" && pwd)
"$top/start.sh" || { "$top/start.sh" stop; exit 1; }
dotnet test "$top/tests/Sydavia.Tests/Sydavia.Tests.vbproj" --nologo "$@"
rc=$?
"$top/start.sh" stop
exit $rc
