#!/bin/bash
# Builds Updater and starts it against the stub update server on 127.0.0.1:8765, in InstallDir
# (/tmp/MockTrading/App, from stubs/http/UpdaterM/Updater.ini) as its working folder.
cd "$(dirname "$0")"
dotnet build src/Updater.vbproj -c Release -v q || exit 1
sed 's#https://downloads.example/UpdaterM#http://127.0.0.1:8765/UpdaterM#' src/App.config > src/bin/Release/net48/Updater.exe.config
python3 -m http.server 8765 --bind 127.0.0.1 --directory stubs/http > /dev/null 2>&1 & HTTP=$!
trap 'kill $HTTP' EXIT
sleep 1
mkdir -p "$HOME/Desktop" /tmp/MockTrading/App
cd /tmp/MockTrading/App && MONO_IOMAP=all mono "$OLDPWD/src/bin/Release/net48/Updater.exe" "$@"
