#!/usr/bin/env bash
# Starts the program with its stand-ins: the GPS module on a pseudo-terminal pair
# (/dev/ttyUSB90 on the program's side) and the EPO FTP server on port 21.
set -e
cd "$(dirname "$0")/.."
dotnet build -v q -nologo src/HostAidingEPO.vbproj
dotnet build -v q -nologo stubs/GpsDevice/GpsDevice.vbproj
gcc -shared -fPIC -o stubs/ptyserial.so stubs/ptyserial.c -ldl
export LD_PRELOAD=$PWD/stubs/ptyserial.so MONO_IOMAP=all
dev=stubs/GpsDevice/bin/Debug/net48/GpsDevice.exe
epo=$(mktemp -d)
mono $dev epo "$epo"
grep -q epo-data.example /etc/hosts || echo "127.0.0.1 epo-data.example" >> /etc/hosts
/usr/bin/python3 -m pyftpdlib -p 21 -d "$epo" >/dev/null 2>&1 & ftp=$!
socat pty,raw,echo=0,link=/dev/ttyUSB90 pty,raw,echo=0,link=/tmp/gps-device & pty=$!
sleep 1
mono $dev /tmp/gps-device "$@" & gps=$!
trap 'kill $gps $pty $ftp 2>/dev/null' EXIT
mono src/bin/Debug/net48/HostAidingEPO.exe
