#!/usr/bin/env bash
# Builds the program, its tests and the stand-ins: the upload server, and the Windows calls
# (put beside the program and the tests).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q tests/PointerLimiter.Tests.vbproj
dotnet build -nologo -v q stubs/UploadServer/UploadServer.vbproj
bash stubs/win32/build.sh src/bin/Debug/net48 tests/bin/Debug/net48
