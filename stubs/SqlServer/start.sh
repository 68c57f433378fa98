#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/SqlServer) in the background, unless one already answers
# on 127.0.0.1:1433, and keeps its pid in the data folder (standin.pid).
# Argument: the data folder (default: stubs/SqlServer/data).
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${1:-$here/data}
export NTLM_USER_FILE="$here/ntlm_users"
answers() { (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; }
answers && exit 0
out=$(dotnet build "$here/SqlServer.vbproj" -nologo -v q 2>&1) || { echo "$out" >&2; exit 1; }
mkdir -p "$data"
nohup dotnet "$here/bin/Debug/net10.0/SqlServerStandIn.dll" --data "$data" >"$data/standin.log" 2>&1 &
echo $! >"$data/standin.pid"
for _ in $(seq 100); do answers && exit 0; sleep 0.2; done
echo "The SQL Server stand-in did not start; see $data/standin.log" >&2
exit 1
