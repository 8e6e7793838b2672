#!/usr/bin/env bash
# Builds everything, starts the stand-ins with a fresh working folder, runs the tests under Mono
# in that folder, and stops what it started.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
work=${VALREVEX_WORK:-$root/work/test}
bash "$root/scripts/build.sh"
bash "$root/scripts/standins.sh" start "$work"
trap 'bash "$root/scripts/standins.sh" stop "$work"' EXIT
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner=$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
set +e
(cd "$work/run" && VALREVEX_RUN="$work/run" VALREVEX_MAIL="$work/mail" mono "$runner" "$root/tests/bin/Debug/net48/ValreVex.Tests.dll" -parallel none) | tee "$work/logs/tests.log"
status=${PIPESTATUS[0]}
set -e
# The closing line in the form CI reads: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$work/logs/tests.log" |
  awk '{ print $1-$2-$3-$4 " passed, " $2+$3 " failed, " $4 " skipped" }'
exit "$status"
