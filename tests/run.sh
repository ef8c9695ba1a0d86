#!/bin/bash
# Builds Updater and runs its tests: starts Xvfb (xvfb-run), the stub update server on 127.0.0.1:8765
# and vsftpd on 127.0.0.1:2121, runs dotnet test, then stops them.
cd "$(dirname "$0")/.."
python3 -m http.server 8765 --bind 127.0.0.1 --directory stubs/http > /dev/null 2>&1 & HTTP=$!
mkdir -p /var/run/vsftpd/empty
vsftpd stubs/ftp/vsftpd.conf -oanon_root="$PWD/stubs/ftp/root" -obanner_file="$PWD/stubs/ftp/banner.txt" & FTP=$!
trap 'kill $HTTP $FTP' EXIT
sleep 2
MONO_IOMAP=all timeout 1200 xvfb-run -a dotnet test tests/UpdaterTests.vbproj
