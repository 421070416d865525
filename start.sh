#!/bin/bash
# Builds if needed, starts the FTP server, lays out run/ and starts the manager's stand-in and the program.
# Lines typed here go to the program over the pipe "Shutdown": 0 ends it.
set -e
cd "$(dirname "$0")"
exe=src/bin/Debug/net48/MyFTPCloudConnection.exe
stub=stubs/MyFTPCloud/bin/Debug/net48/MyFTPCloud.exe
[ -f $exe ] || dotnet build src
[ -f $stub ] || dotnet build stubs/MyFTPCloud
bash ftp/start.sh
mkdir -p run/C:/MyFTP_Cloud run/local /MyFTP_Cloud
[ -f run/C:/MyFTP_Cloud/Data.Connections ] ||
    printf '%s\n' "$PWD/run/local" myftpcloud myftpcloud ftp://127.0.0.1:2121/ > run/C:/MyFTP_Cloud/Data.Connections
# The error dialog's Yes checks for a file of that very name here, then starts /MyFTP_Cloud/MyFTPCloud.exe.
cp $stub 'run/C:\MyFTP_Cloud\MyFTPCloud.exe'
cp $stub /MyFTP_Cloud/MyFTPCloud.exe
cd run
x=; [ -n "$DISPLAY" ] || x="xvfb-run -a"
MONO_IOMAP=all $x mono ../$exe &
mono ../$stub
