#!/usr/bin/env bash
# Starts DalbeBex as built by ./test.sh, with the stand-ins of stubs/ beside it, under Xvfb when
# there is no display, in a network namespace of its own (loopback only). The first start writes
# Discovery.pg2 naming only a web cache on loopback (127.0.0.1:6348), so no web cache off this
# machine is ever asked. The web cache and hub stand-ins (stubs/WebCache, stubs/Hub) run on
# loopback while the program runs: the web cache on 127.0.0.1:6348 knows the hub on
# 127.0.0.2:6346. Their output goes to WebCache.log and Hub.log beside the exe.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
app="$here/src/bin/Release/net48"
cache="$here/stubs/WebCache/bin/Release/net48/WebCache.exe"
hub="$here/stubs/Hub/bin/Release/net48/Hub.exe"
[ -f "$app/DalbeBex.exe" ] || dotnet build "$here/src/DalbeBex.vbproj" -c Release -nologo -v q
[ -f "$cache" ] || dotnet build "$here/stubs/WebCache/WebCache.vbproj" -c Release -nologo -v q
[ -f "$hub" ] || dotnet build "$here/stubs/Hub/Hub.vbproj" -c Release -nologo -v q
# The rest runs in a network namespace of its own with only loopback, where Mono's address for
# this host (which the program binds and advertises) is 127.0.0.1, as the stand-ins see it.
if [ -z "${DALBEBEX_NETNS:-}" ]; then
  exec env DALBEBEX_NETNS=1 unshare -n "$0" "$@"
fi
ip link set lo up
if [ ! -f "$app/Discovery.pg2" ]; then
  # Int32 version 9, Int32 count 1, then String url, Int32 failures, Int32 accesses, Boolean blocked
  printf '\x09\x00\x00\x00\x01\x00\x00\x00\x16http://127.0.0.1:6348/\x00\x00\x00\x00\x00\x00\x00\x00\x00' > "$app/Discovery.pg2"
fi
mono "$cache" 127.0.0.1:6348 127.0.0.2:6346 > "$app/WebCache.log" 2>&1 &
cache_pid=$!
mono "$hub" 127.0.0.2:6346 > "$app/Hub.log" 2>&1 &
hub_pid=$!
trap 'kill $cache_pid $hub_pid 2>/dev/null' EXIT
export MONO_IOMAP=all FONTCONFIG_FILE="$here/stubs/fonts.conf"
cd "$app"
if [ -n "${DISPLAY:-}" ]; then
  mono DalbeBex.exe "$@"
else
  xvfb-run -a -s "-screen 0 1024x768x24" mono DalbeBex.exe "$@"
fi
