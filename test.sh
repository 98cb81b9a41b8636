#!/usr/bin/env bash
# Builds and runs all tests under Mono on $DISPLAY (an X server such as Xvfb). As root: the stand-in
# controller links its port as /dev/ttyUSB9.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q tests/Paracon3.Tests/Paracon3.Tests.vbproj
cd tests/Paracon3.Tests/bin/Debug/net48
out=$(mktemp)
status=0
MONO_IOMAP=all LD_PRELOAD="$PWD/ptyserial.so" timeout 900 mono xunit.console.exe Paracon3.Tests.dll -noappdomain > "$out" 2>&1 || status=$?
cat "$out"
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out" |
    { read total errors failed skipped && echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; }
exit $status
