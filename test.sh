#!/usr/bin/env bash
# Builds the program and its tests and runs them under Mono (and Xvfb when there is no display).
set -e
cd "$(dirname "$0")"
[ -n "$DISPLAY" ] || exec xvfb-run -a "$0" "$@"
dotnet build -v q -nologo tests/Tests.vbproj
gcc -shared -fPIC -o stubs/ptyserial.so stubs/ptyserial.c -ldl
export LD_PRELOAD=$PWD/stubs/ptyserial.so MONO_IOMAP=all
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
set +e
mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow > test.log 2>&1
rc=$?
cat test.log
pkill -f hepo-test
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' test.log | tail -1 |
  { read t e f s; echo "$((t - e - f - s)) passed, $((e + f)) failed"; }
rm -f test.log
exit $rc
