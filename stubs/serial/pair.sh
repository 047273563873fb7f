#!/usr/bin/env bash
# A stand-in for a serial device and its cable, for running LanleRen here. Builds modemlines.so
# (see modemlines.c) into the given folder, then starts a socat pseudo-terminal pair there, linked
# as COM1, the program's end (Mono opens port COM1 as that name in its working folder), and as
# TERMINAL, the terminal's end. Prints socat's process ID; socat runs until it is stopped.
set -euo pipefail
szFolder=$(cd "${1:-.}" && pwd)
gcc -shared -fPIC -o "$szFolder/modemlines.so" "$(dirname "$0")/modemlines.c" -ldl
rm -f "$szFolder/COM1" "$szFolder/TERMINAL"
socat pty,raw,echo=0,link="$szFolder/COM1" pty,raw,echo=0,link="$szFolder/TERMINAL" > /dev/null 2>&1 &
echo $!
while [ ! -e "$szFolder/COM1" ] || [ ! -e "$szFolder/TERMINAL" ]; do sleep 0.1; done
