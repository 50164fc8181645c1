#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono; the last line reads "N passed, N failed".
cd "$(dirname "$0")"
dotnet build seldenix.slnx -nologo -v q -clp:ErrorsOnly || exit 1
export MONO_IOMAP=all PATH=$PWD/stubs/vbnc:$PATH
RUNNER=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
RESULT=$(mktemp)
mono "$RUNNER" tests/bin/Debug/net48/tests.dll -noappdomain -parallel none -xml "$RESULT"
RC=$?
PASSED=$(grep -o 'passed="[0-9]*"' "$RESULT" | head -1 | tr -dc 0-9)
FAILED=$(grep -o 'failed="[0-9]*"' "$RESULT" | head -1 | tr -dc 0-9)
rm -f "$RESULT"
echo "${PASSED:-0} passed, ${FAILED:-0} failed"
[ "$RC" = 0 ] && [ "${FAILED:-1}" = 0 ] && [ "${PASSED:-0}" != 0 ]
