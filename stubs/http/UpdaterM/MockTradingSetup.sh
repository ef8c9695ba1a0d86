#!/bin/sh
# Stand-in for MockTrading's setup program: puts the program into InstallDir, runnable.
dir=/tmp/MockTrading/App
mkdir -p "$dir"
curl -sf -o "$dir/MockTrading.sh" http://127.0.0.1:8765/UpdaterM/MockTrading.sh && chmod +x "$dir/MockTrading.sh"
