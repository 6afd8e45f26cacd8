#!/usr/bin/env bash
# Builds everything and runs the tests under Mono. Run it on a display: xvfb-run -a bash test.sh
# Dialogs are activated by a window manager, as on a desktop, so one (openbox) is started here.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build LordaLia.sln -nologo -v q || exit 1
openbox >/dev/null 2>&1 &
wm=$!
sleep 1
dotnet test Tests/AddinTests/AddinTests.vbproj --no-build -nologo 2>&1 | tee test-output.log
status=${PIPESTATUS[0]}
kill $wm 2>/dev/null
line=$(grep -E "(Passed|Failed)! +- Failed: +[0-9]+, Passed: +[0-9]+" test-output.log | tail -1)
failed=$(echo "$line" | sed -E 's/.*Failed: +([0-9]+).*/\1/')
passed=$(echo "$line" | sed -E 's/.*Passed: +([0-9]+).*/\1/')
rm -f test-output.log
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ -n "$line" ]
