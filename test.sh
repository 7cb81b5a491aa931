#!/usr/bin/env bash
# Installs what the build needs, builds, and runs the tests under Xvfb, with the pty preload
# library (stubs/ptyioctl.so) in the test process and a settings folder of their own.
set -euo pipefail
cd "$(dirname "$0")"
bash build.sh
export LD_PRELOAD=$PWD/stubs/ptyioctl.so XDG_CONFIG_HOME=$(mktemp -d)
packages=$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")
runner=$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
xvfb-run -a -s "-screen 0 1920x1200x24" \
    mono "$runner" tests/YaesuCatControl.Tests/bin/Debug/net48/YaesuCatControl.Tests.dll -noshadow
