#!/usr/bin/env bash
# Builds the native stand-ins, one shared library each, into lib/ (SecManSrv's build copies them
# beside SecManSrv.exe, where its dllmap finds them).
set -e
cd "$(dirname "$0")"
mkdir -p lib
for c in SecManDLL UhhDLL kernel32; do
  gcc -shared -fPIC -O2 -o "lib/lib$c.so" "$c.c"
done
for d in T800:T800 5000:s5000 Versadac:versadac WinDom:WinDom; do
  gcc -shared -fPIC -O2 -DP="${d#*:}" -o "lib/libSecMan${d%%:*}.so" device.c -l:libsqlite3.so.0
done
