#!/usr/bin/env bash
# Builds everything and runs all tests under Mono in a virtual X display, with the stand-ins.
set -euo pipefail
cd "$(dirname "$0")/.."
bash build.sh
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$runner" tests/bin/Debug/net48/PointerLimiter.Tests.dll -noappdomain -parallel none "$@"
