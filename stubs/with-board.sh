#!/usr/bin/env bash
# Stand-in for the WBC board and what Windows gives the programs: runs a command beside the board
# stand-in on COM5, in the run folder run/ (Mono opens a port name as a path relative to the
# working folder). The board prints what it receives, also into run/board.log. The PnP device
# list that the WMI stand-in reads holds the board; WBCsvc is installed for the service-control
# stand-in; event log entries land in files under run/eventlog/WBCsvcLog.
# Usage: stubs/with-board.sh COMMAND [ARGUMENTS...]
set -eu
stubs=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$stubs")
[ -n "${DISPLAY:-}" ] || exec xvfb-run -a -s "-screen 0 1024x768x24" "$0" "$@"
run=$root/run
mkdir -p "$run"
[ "$run/modemlines.so" -nt "$stubs/modemlines.c" ] || gcc -shared -fPIC -o "$run/modemlines.so" "$stubs/modemlines.c" -ldl
cd "$run"
echo "WBC USB Serial (COM5)" > pnp.txt
socat PTY,link=COM5,rawer EXEC:"python3 $stubs/board.py" 2> >(tee -a board.log >&2) &
board=$!
trap 'kill $board 2>/dev/null' EXIT
while [ ! -e COM5 ]; do sleep 0.1; done
export PNP_ENTITIES=$run/pnp.txt LD_PRELOAD=$run/modemlines.so MONO_EVENTLOG_TYPE=local:$run/eventlog
export SERVICES_DIR=$root/002_WBCsvc/src/bin/Debug/net48
"$@"
