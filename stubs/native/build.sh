#!/usr/bin/env bash
# Builds the native stand-ins (one shared library each) next to SecManSrv, where its dllmap finds them.
set -e
cd "$(dirname "$0")"
mkdir -p lib
for c in *.c; do
  [ -e "$c" ] || continue
  gcc -shared -fPIC -O2 -o "lib/lib${c%.c}.so" "$c"
done
