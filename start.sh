#!/usr/bin/env bash
# Starts DalbeBex as built by ./test.sh, with the stand-ins of stubs/ beside it, under Xvfb when
# there is no display. The first start writes Discovery.pg2 naming only a web cache on loopback
# (127.0.0.1:6348), so no web cache off this machine is ever asked.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
app="$here/src/bin/Release/net48"
[ -f "$app/DalbeBex.exe" ] || dotnet build "$here/src/DalbeBex.vbproj" -c Release -nologo -v q
if [ ! -f "$app/Discovery.pg2" ]; then
  # Int32 version 9, Int32 count 1, then String url, Int32 failures, Int32 accesses, Boolean blocked
  printf '\x09\x00\x00\x00\x01\x00\x00\x00\x16http://127.0.0.1:6348/\x00\x00\x00\x00\x00\x00\x00\x00\x00' > "$app/Discovery.pg2"
fi
export MONO_IOMAP=all FONTCONFIG_FILE="$here/stubs/fonts.conf"
cd "$app"
if [ -n "${DISPLAY:-}" ]; then
  exec mono DalbeBex.exe "$@"
else
  exec xvfb-run -a -s "-screen 0 1024x768x24" mono DalbeBex.exe "$@"
fi
