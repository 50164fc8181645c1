#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono; the last line reads "N passed, N failed".
cd "$(dirname "$0")"
dotnet build seldenix.slnx -nologo -v q -clp:ErrorsOnly || exit 1
CFG=$(mktemp -d)
# As in start.sh: no shadow copies of the site's bin assemblies, so CreateObject finds the stand-ins.
cp -r /etc/mono "$CFG/"
sed -i 's|<system.web>|<system.web><hostingEnvironment shadowCopyBinAssemblies="false" />|' "$CFG/mono/4.5/web.config"
export MONO_IOMAP=all PATH=$PWD/stubs/vbnc:$PATH MONO_CFG_DIR=$CFG
RUNNER=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
RESULT=$(mktemp)
mono "$RUNNER" tests/bin/Debug/net48/tests.dll -noappdomain -parallel none -xml "$RESULT"
RC=$?
PASSED=$(grep -o 'passed="[0-9]*"' "$RESULT" | head -1 | tr -dc 0-9)
FAILED=$(grep -o 'failed="[0-9]*"' "$RESULT" | head -1 | tr -dc 0-9)
rm -f "$RESULT"
echo "${PASSED:-0} passed, ${FAILED:-0} failed"
[ "$RC" = 0 ] && [ "${FAILED:-1}" = 0 ] && [ "${PASSED:-0}" != 0 ]
