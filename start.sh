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
# --copy NAME: one of several copies, each on an address of its own (a copy will not download from its own), as root.
# A copy runs in the network namespace dalbebex-NAME from the app folder copies/NAME (the built
# files copied in; its settings, shares and downloads its own), joined by a veth pair to a bridge
# in the namespace dalbebex-lan (10.77.0.1/24), where the hub (10.77.0.1:6346) and the web cache
# (10.77.0.1:6348) run while any copy does. Copies get 10.77.0.2, .3, ... in start order.
if [ "${1:-}" = "--copy" ]; then
  name=${2:?--copy needs a name}; shift 2
  ns=dalbebex-$name lan=dalbebex-lan dir="$here/copies/$name"
  if ip netns list | grep -qx "$ns\( .*\)\?"; then echo "copy $name is running" >&2; exit 1; fi
  mkdir -p "$dir"
  if ! ip netns list | grep -qx "$lan\( .*\)\?"; then
    ip netns add $lan
    ip -n $lan link set lo up
    ip -n $lan link add dbx0 type bridge
    ip -n $lan addr add 10.77.0.1/24 dev dbx0
    ip -n $lan link set dbx0 up
    ip netns exec $lan mono "$cache" 10.77.0.1:6348 10.77.0.1:6346 > "$here/copies/WebCache.log" 2>&1 &
    ip netns exec $lan mono "$hub" 10.77.0.1:6346 > "$here/copies/Hub.log" 2>&1 &
  fi
  used=$(ip -n $lan -o link show master dbx0 | sed -n 's/^[0-9]*: dbx\([0-9]*\)@.*/\1/p')
  n=2
  while echo "$used" | grep -qx $n; do n=$((n + 1)); done
  ip netns add $ns
  ip link add dbx$n type veth peer name eth0 netns $ns
  ip link set dbx$n netns $lan
  ip -n $lan link set dbx$n master dbx0 up
  ip -n $ns addr add 10.77.0.$n/24 dev eth0
  ip -n $ns link set eth0 up
  ip -n $ns link set lo up
  mkdir -p /etc/netns/$ns
  printf '127.0.0.1 localhost\n10.77.0.%s %s\n' $n "$(hostname)" > /etc/netns/$ns/hosts
  cp "$app"/DalbeBex.exe "$app"/DalbeBex.exe.config "$app"/*.dll "$app"/*.so "$dir"/
  if [ ! -f "$dir/Discovery.pg2" ]; then
    printf '\x09\x00\x00\x00\x01\x00\x00\x00\x16http://10.77.0.1:6348/\x00\x00\x00\x00\x00\x00\x00\x00\x00' > "$dir/Discovery.pg2"
  fi
  finish() {
    ip netns del $ns; rm -rf /etc/netns/$ns
    if ! ip netns list | grep -v "^$lan" | grep -q '^dalbebex-'; then
      for pid in $(ip netns pids $lan 2>/dev/null); do kill $pid; done
      ip netns del $lan 2>/dev/null || true
    fi
  }
  trap finish EXIT
  export MONO_IOMAP=all FONTCONFIG_FILE="$here/stubs/fonts.conf"
  cd "$dir"
  echo "copy $name: 10.77.0.$n, folder $dir"
  if [ -n "${DISPLAY:-}" ]; then
    ip netns exec $ns mono DalbeBex.exe "$@"
  else
    ip netns exec $ns xvfb-run -a -s "-screen 0 1024x768x24" mono DalbeBex.exe "$@"
  fi
  exit
fi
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
