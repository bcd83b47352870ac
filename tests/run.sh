#!/usr/bin/env bash
# Builds everything, then runs the tests under Xvfb in a network namespace of their own: only lo,
# up, with the address 127.0.0.2/8 in place of 127.0.0.1/8, so this PC's one adapter address is not
# the loopback address (all of 127.0.0.0/8 stays local).
set -euo pipefail
cd "$(dirname "$0")/.."
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
dotnet build Build.slnx
unshare -n bash -c '
  set -euo pipefail
  ip link set lo up
  ip addr del 127.0.0.1/8 dev lo
  ip addr add 127.0.0.2/8 dev lo
  export MONO_IOMAP=all
  xvfb-run -a dotnet test tests/Tests.vbproj --no-build --no-restore --blame-hang-timeout 5m --blame-hang-dump-type none 2>&1 | tee /tmp/telveren-tests.log
  exit "${PIPESTATUS[0]}"
' && rc=0 || rc=$?
sed -n "s/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\2 passed, \1 failed/p" /tmp/telveren-tests.log | tail -1
exit $rc
