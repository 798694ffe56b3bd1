#!/bin/sh
# Builds every part and runs every test, under Xvfb for the Windows Forms tests.
set -e
cd "$(dirname "$0")"
dotnet build Libraries.slnx
xvfb-run -a dotnet test Libraries.slnx --no-build
