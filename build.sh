#!/usr/bin/env bash
# Installs what the build and the start need (Debian's mono-devel, xvfb, socat, xdg-utils, and
# dillo as the user guide's browser when there is none), then builds the
# program, the stand-in radio and its pty preload library (stubs/), and the tests.
set -euo pipefail
cd "$(dirname "$0")"
missing=()
command -v mono >/dev/null || missing+=(mono-devel)
command -v xvfb-run >/dev/null || missing+=(xvfb xauth)
command -v socat >/dev/null || missing+=(socat)
command -v xdg-open >/dev/null || missing+=(xdg-utils)
command -v x-www-browser >/dev/null || missing+=(dillo)
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi
gcc -shared -fPIC -o stubs/ptyioctl.so stubs/ptyioctl.c -ldl
dotnet build tests/YaesuCatControl.Tests -nologo -v q -clp:ErrorsOnly
