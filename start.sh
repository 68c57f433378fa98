#!/usr/bin/env bash
# Starts ValtaTra under Mono (on $DISPLAY, or on an Xvfb display of its own when there is none)
# with the SQL Server stand-in in the background.
set -e
root=$(cd "$(dirname "$0")" && pwd)
data="$root/stubs/SqlServer/data"
dotnet build "$root/src/ValtaTra.vbproj" -nologo -v q >/dev/null
dotnet build "$root/stubs/SqlServer/SqlServer.vbproj" -nologo -v q >/dev/null
export NTLM_USER_FILE="$root/stubs/SqlServer/ntlm_users" MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
program="$root/src/bin/Debug/net48/ValtaTra.exe"
if ls "$data"/ZenleRioDB.* >/dev/null 2>&1 || (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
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
bash "$root/stubs/SqlServer/start.sh" "$data"
wait "$pid"
