#!/bin/bash
# Builds the Windows API stand-in (stubs/WinApiStandIn/bin/libWinApiStandIn.so) with Debian's gcc.
# The projects whose .dll.config maps a Windows DLL to it copy the library beside their assemblies.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p bin
gcc -shared -fPIC -O2 -Wall -Wextra -Werror -o bin/libWinApiStandIn.so *.c
