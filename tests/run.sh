#!/bin/bash
# Starts the FTP server, builds the program and its tests, and runs the tests under mono and Xvfb.
set -e
cd "$(dirname "$0")"
bash ../ftp/start.sh
dotnet build -nologo -v q
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    bin/Debug/net48/MyFTPCloudConnection.Tests.dll
