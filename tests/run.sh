#!/usr/bin/env bash
# Builds ValtaTra with its tests and runs them under Mono on an Xvfb display: first the tests that
# need no SQL Server (with none running), then the others against a SQL Server stand-in of their
# own on a fresh data folder. Prints "N passed, N failed"; exits 1 on any failure.
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/tests/ValtaTra.Tests/ValtaTra.Tests.vbproj" -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
bin="$root/tests/ValtaTra.Tests/bin/Debug/net48"

work=$(mktemp -d)
export NTLM_USER_FILE="$root/stubs/SqlServer/ntlm_users" MONO_IOMAP=all DISPLAY=:97
mkdir -p "$work/home"
Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
xvfb=$!
# the stand-in that start.sh started, by its pid
stop() { [ -f "$1/standin.pid" ] && kill "$(cat "$1/standin.pid")" 2>/dev/null && rm "$1/standin.pid" && sleep 1; }
stop "$root/stubs/SqlServer/data"
trap 'kill $xvfb 2>/dev/null; stop "$work/sqldata"; rm -rf "$work"' EXIT
sleep 1

passed=0; failed=0
run() {
  (cd "$bin" && HOME="$work/home" timeout 1200 mono "$runner" ValtaTra.Tests.dll -parallel none -noshadow -noappdomain "$@") | tee "$work/out.txt"
  local total fail err skip
  read -r total fail err skip < <(grep -oE 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$work/out.txt" |
    sed -E 's/Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+)/\1 \3 \2 \4/')
  if [ -z "${total:-}" ]; then failed=$((failed + 1)); return; fi
  passed=$((passed + total - fail - err - skip)); failed=$((failed + fail + err))
}
run -trait Server=None
bash "$root/stubs/SqlServer/start.sh" "$work/sqldata" || exit 1
run -notrait Server=None
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
