#!/usr/bin/env bash
# Starts ngircd with stubs/ngircd.conf, then the chat client in the stand-in Wisej host, on the
# display, or under xvfb-run where there is none. The server stops when the window closes.
set -e
cd "$(dirname "$0")"
dotnet build stubs/WisejHost
ngircd -n -f "$PWD/stubs/ngircd.conf" &
server=$!
trap 'kill $server' EXIT
host=(mono stubs/WisejHost/bin/Debug/net48/WisejHost.exe)
if [ -n "${DISPLAY:-}" ]; then "${host[@]}"; else xvfb-run -a "${host[@]}"; fi
