#!/usr/bin/env bash
# Installs what a new Debian machine lacks, builds DalbeBex, its stubs and its tests, and runs the
# tests under Mono and Xvfb. Ends with the line "N passed, N failed"; exits non-zero on a failure.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
cd "$here"

need=""
for p in mono-complete xvfb xauth libgdiplus gcc make zlib1g-dev librhash-dev fonts-liberation nginx xprintidle iproute2; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  # No service starts on install: the tests start nginx themselves, on loopback only.
  policy=""
  [ -e /usr/sbin/policy-rc.d ] || { printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d; chmod +x /usr/sbin/policy-rc.d; policy=1; }
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
  [ -z "$policy" ] || rm -f /usr/sbin/policy-rc.d
fi

dotnet build tests/DalbeBex.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly

runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
results=$(mktemp -d)/results.xml
export MONO_IOMAP=all FONTCONFIG_FILE="$here/stubs/fonts.conf"
set +e
# In a network namespace of its own with only loopback: nothing the tests start can reach past this
# machine, and Mono's address for this host (which the program binds) is 127.0.0.1.
unshare -n sh -c 'ip link set lo up && exec "$@"' sh \
  xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" tests/bin/Release/net48/DalbeBex.Tests.dll \
  -noshadow -parallel none -xml "$results"
code=$?
set -e
python3 - "$results" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find("assembly")
    print("%s passed, %s failed" % (a.get("passed"), int(a.get("failed")) + int(a.get("errors") or 0)))
except Exception:
    print("0 passed, 1 failed")
PY
exit $code
