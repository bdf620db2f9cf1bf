#!/usr/bin/env bash
# Builds the stand-in of the Windows DLLs (win32.c -> libuser32.so) and puts it beside
# PointerLimiter.exe in each output folder given, adding to PointerLimiter.exe.config the
# <dllmap> lines that send gdi32.dll and kernel32.dll to it (Mono finds user32 by itself).
# Run it after each build, which rewrites the exe.config; used only here, never on Windows.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
gcc -shared -fPIC -O2 -pthread -Wl,-z,nodelete -o "$here/libuser32.so" "$here/win32.c"
for dir in "$@"; do
  cp "$here/libuser32.so" "$dir/"
  config="$dir/PointerLimiter.exe.config"
  [ -f "$config" ] || printf '<?xml version="1.0" encoding="utf-8"?>\n<configuration>\n</configuration>\n' > "$config"
  grep -q 'dllmap dll="gdi32.dll"' "$config" ||
    sed -i 's|</configuration>|  <dllmap dll="gdi32.dll" target="libuser32.so" />\n  <dllmap dll="kernel32.dll" target="libuser32.so" />\n</configuration>|' "$config"
done
