#!/usr/bin/env bash
# Starts sample01 against the mark reader stand-in from stubs/: builds what is missing, links COM3 in
# the program's working directory to a pseudo-terminal whose other end runs the stand-in on the sheet
# given (stubs/sheet.txt by default), and ends the stand-in when the program closes.
set -e
cd "$(dirname "$0")"
root=$PWD
sheet=$(realpath -m "${1:-stubs/sheet.txt}")
dotnet build -v q -nologo src/sample01.vbproj
dotnet build -v q -nologo stubs/OmrReader.vbproj
gcc -shared -fPIC -o stubs/bin/line.so stubs/line.c -ldl
cd src/bin/Debug/net48
rm -f COM3
socat pty,link=COM3,raw,echo=0 EXEC:"mono $root/stubs/bin/Debug/net48/OmrReader.exe $sheet" &
trap 'kill %1 2>/dev/null' EXIT
while [ ! -e COM3 ]; do sleep 0.1; done
LD_PRELOAD=$root/stubs/bin/line.so mono sample01.exe
