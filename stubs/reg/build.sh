#!/bin/sh
# Builds libreg.so, the stand-in for reg.dll, into the folder given (default: this folder).
set -e
out="${1:-$(dirname "$0")}"
mkdir -p "$out"
gcc -shared -fPIC -O2 -Wall -o "$out/libreg.so" "$(dirname "$0")/reg.c"
