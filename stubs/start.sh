#!/bin/bash
# Runs a command against the stand-ins of what External reaches: points db.example and
# www.vendor.example at this machine (a line in /etc/hosts, added when missing), builds everything,
# starts stubs/Server (SQL Server on 127.0.0.1:1433 and the web site on port 80; it prints each web
# request), then runs the command with MONO_IOMAP=all, MONO_REGISTRY_PATH at the registry stand-in
# (stubs/registry: MDAC's FullInstallVer) and a display (Xvfb when none is set), and stops the server.
# Usage: bash stubs/start.sh COMMAND [ARGUMENTS...]
set -e
here=$(cd "$(dirname "$0")" && pwd)
grep -q "www.vendor.example" /etc/hosts || echo "127.0.0.1 db.example www.vendor.example" >> /etc/hosts
dotnet build "$here/.." -v q -nologo -clp:NoSummary
mono "$here/Server/bin/Debug/net48/Server.exe" "$here/applications.csv" &
server=$!
trap 'kill $server' EXIT
for i in $(seq 100); do
    (exec 3<>/dev/tcp/127.0.0.1/1433 && exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null && break
    sleep 0.2
done
export MONO_IOMAP=all MONO_REGISTRY_PATH="$here/registry"
if [ -n "$DISPLAY" ]; then "$@"; else xvfb-run -a "$@"; fi
