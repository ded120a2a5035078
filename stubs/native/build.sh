#!/usr/bin/env bash
# Compiles the native stand-ins into stubs/native/lib, the folder to put on LD_LIBRARY_PATH.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p lib
for dll in kernel32 user32 wtsapi32; do
  gcc -shared -fPIC -O2 -Wall -o "lib/lib$dll.so" "$dll.c"
done
