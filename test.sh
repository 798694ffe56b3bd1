#!/bin/bash
# Builds every part, starts the SQL Server stand-in on a fresh database file, runs every test (under
# Xvfb for the Windows Forms tests), then stops the stand-in.
set -e
cd "$(dirname "$0")"
dotnet build Libraries.slnx
database="$(mktemp -d)/test.db"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 "$database" &
trap "kill $!" EXIT
until (echo > /dev/tcp/127.0.0.1/14330) 2> /dev/null; do sleep 0.2; done
export DBDLL_CONNECTIONSTRING="Data Source=localhost,14330;User ID=sa;Password=sa"
xvfb-run -a dotnet test Libraries.slnx --no-build
