#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono; the last line reads "N passed, N failed".
cd "$(dirname "$0")"
SNAP=$(mktemp -d)
# The build and a snapshot of its output are taken under a lock, so that runs side by side don't
# read each other's half-written files.
flock /tmp/seldenix-build.lock sh -c "dotnet build seldenix.slnx -nologo -v q -clp:ErrorsOnly && cp -r tests/bin/Debug/net48 $SNAP/tests && cp -r 006_seldenixweb/src $SNAP/site" || exit 1
export PRM_ROOT=$PWD PRM_SITE=$SNAP/site
CFG=$(mktemp -d)
# As in start.sh: no shadow copies of the site's bin assemblies, so CreateObject finds the stand-ins.
cp -r /etc/mono "$CFG/"
sed -i 's|<system.web>|<system.web><hostingEnvironment shadowCopyBinAssemblies="false" />|' "$CFG/mono/4.5/web.config"
export MONO_IOMAP=all PATH=$PWD/stubs/vbnc:$PATH MONO_CFG_DIR=$CFG
RUNNER=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
RESULT=$(mktemp)
mono "$RUNNER" $SNAP/tests/tests.dll -noappdomain -parallel none -xml "$RESULT" "$@"
RC=$?
PASSED=$(grep -o 'passed="[0-9]*"' "$RESULT" | head -1 | tr -dc 0-9)
FAILED=$(grep -o 'failed="[0-9]*"' "$RESULT" | head -1 | tr -dc 0-9)
rm -rf "$RESULT" "$SNAP" "$CFG"
echo "${PASSED:-0} passed, ${FAILED:-0} failed"
[ "$RC" = 0 ] && [ "${FAILED:-1}" = 0 ] && [ "${PASSED:-0}" != 0 ]
