#!/usr/bin/env bash
# Runs SoftPhoneApp, its tests or any command inside a private network namespace whose only
# interface is loopback, with the stand-ins started there first: MariaDB (for the SQL Server
# stand-in, stubs/db) and kamailio (the PBX stand-in, stubs/pbx).
#   stubs/sandbox.sh start      build and open the program (needs a display)
#   stubs/sandbox.sh test       build everything and run all tests under Xvfb
#   stubs/sandbox.sh CMD ...    any command in the namespace (e.g. baresip -f DIR)
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$here")
ns=${SOFTPHONE_NETNS:-softphone}
export MONO_IOMAP=all MSBUILDDISABLENODEREUSE=1 DOTNET_CLI_TELEMETRY_OPTOUT=1
export SOFTPHONE_DB_DIR=${SOFTPHONE_DB_DIR:-/tmp/softphone-mariadb-$ns} SOFTPHONE_RUN=${SOFTPHONE_RUN:-/tmp/softphone-run-$ns}

# Without a sound card, ALSA's default device fails slowly on every sound the program plays (ring
# statuses, ring tone) while holding a thread-pool thread, which delays SIP handling by seconds;
# its null device takes the sounds at once, as a machine with a sound card does.
if ! grep -q '[0-9]' /proc/asound/cards 2>/dev/null; then
  mkdir -p "$SOFTPHONE_RUN"
  echo 'pcm.!default { type null }' > "$SOFTPHONE_RUN/alsa-null.conf"
  export ALSA_CONFIG_PATH="$SOFTPHONE_RUN/alsa-null.conf"
fi

[ -e "/run/netns/$ns" ] || ip netns add "$ns"
inns() { ip netns exec "$ns" "$@"; }
inns ip link set lo up
inns bash "$here/db/start-mariadb.sh"
inns bash "$here/pbx/start-kamailio.sh"

case "${1:-start}" in
  start)
    dotnet build "$root/src/SoftPhoneApp.vbproj" -nologo -v q
    # From its own folder: Mono starts the Explorer stand-in (explorer.exe) from the current folder.
    cd "$root/src/bin/Debug/net48"
    exec ip netns exec "$ns" mono SoftPhoneApp.exe ;;
  test)
    dotnet build "$root/tests/SoftPhoneApp.Tests/SoftPhoneApp.Tests.vbproj" -nologo -v q
    # The tests' own ApplicationData (Mono's is XDG_CONFIG_HOME), so they never touch the user's files.
    export XDG_CONFIG_HOME="$SOFTPHONE_RUN/config"
    rm -rf "$XDG_CONFIG_HOME"
    exec ip netns exec "$ns" xvfb-run -a dotnet test "$root/tests/SoftPhoneApp.Tests/SoftPhoneApp.Tests.vbproj" --no-build \
      --logger "trx;LogFileName=results.trx" --results-directory "${SOFTPHONE_RESULTS:-$SOFTPHONE_RUN/results}" ;;
  *)
    exec ip netns exec "$ns" "$@" ;;
esac
