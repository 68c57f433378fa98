#!/usr/bin/env bash
# Starts ValtaTra under Mono (on $DISPLAY, or on an Xvfb display of its own when there is none)
# with the SQL Server stand-in in the background.
set -e
root=$(cd "$(dirname "$0")" && pwd)
data="$root/stubs/SqlServer/data"
for project in src/ValtaTra.vbproj stubs/SqlServer/SqlServer.vbproj; do
  out=$(dotnet build "$root/$project" -nologo -v q 2>&1) || { echo "$out" >&2; exit 1; }
done
export NTLM_USER_FILE="$root/stubs/SqlServer/ntlm_users" MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
program="$root/src/bin/Debug/net48/ValtaTra.exe"
database() { ls "$data"/ZenleRioDB.* >/dev/null 2>&1; }
if database || (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  bash "$root/stubs/SqlServer/start.sh" "$data"
  exec mono "$program"
fi
# First start, no database yet: the stand-in comes up once the login has looked for SQL Server,
# standing in for the SQL Server that "SQL Kur" installs, so the setup it offers finds it.
mono "$program" &
pid=$!
until xwininfo -root -tree 2>/dev/null | grep -qE '"(SQL Server Bulunam|Login)'; do
  kill -0 "$pid" 2>/dev/null || exit 0
  sleep 0.3
done
rm -f "$data/standin.pid"
bash "$root/stubs/SqlServer/start.sh" "$data"
wait "$pid" || true
# No database made (the setup refused or left): the stand-in started here stops, so the next start
# offers the setup again.
if ! database && [ -f "$data/standin.pid" ]; then
  kill "$(cat "$data/standin.pid")"
  rm "$data/standin.pid"
fi
