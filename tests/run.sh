#!/usr/bin/env bash
# Builds everything, then runs the tests in a network namespace of their own (only lo, up) and a
# mount namespace whose /etc/hosts gives this PC's name the address 127.0.0.2, under Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
dotnet build Build.slnx
unshare -n -m bash -c '
  set -euo pipefail
  ip link set lo up
  hosts=$(mktemp)
  printf "127.0.0.1 localhost\n127.0.0.2 %s\n" "$(hostname)" > "$hosts"
  mount --bind "$hosts" /etc/hosts
  export MONO_IOMAP=all
  xvfb-run -a dotnet test tests/Tests.vbproj --no-build --no-restore 2>&1 | tee /tmp/telveren-tests.log
  exit "${PIPESTATUS[0]}"
' && rc=0 || rc=$?
sed -n "s/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\2 passed, \1 failed/p" /tmp/telveren-tests.log | tail -1
exit $rc
