#!/usr/bin/env bash
# Installs what the build needs (Debian's mono-devel, xvfb, socat), then builds the program, the
# stand-in radio and its pty preload library (stubs/), and the tests.
set -euo pipefail
cd "$(dirname "$0")"
missing=()
command -v mono >/dev/null || missing+=(mono-devel)
command -v xvfb-run >/dev/null || missing+=(xvfb xauth)
command -v socat >/dev/null || missing+=(socat)
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi
gcc -shared -fPIC -o stubs/ptyioctl.so stubs/ptyioctl.c -ldl
dotnet build tests/YaesuCatControl.Tests -nologo -v q -clp:ErrorsOnly
