# Sourced by build.sh, start.sh and tests: starts every stand-in (each stubs/<X>/up.sh, which starts its server in the
# background unless its port already answers and records the pid in .run/pids) and stops what it started.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
export RUN="$ROOT/.run"
mkdir -p "$RUN/pids" "$RUN/logs"
port_up() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_port() { for _ in $(seq 1 150); do port_up "$1" && return 0; sleep 0.2; done; echo "stand-in on port $1 did not start" >&2; return 1; }
# start_bg NAME PORT COMMAND...: starts COMMAND unless PORT answers, then waits for the port.
start_bg() {
  local name=$1 port=$2; shift 2
  port_up "$port" && return 0
  nohup "$@" >"$RUN/logs/$name.log" 2>&1 &
  echo $! >"$RUN/pids/$name"
  STARTED="${STARTED:-} $name"
  wait_port "$port"
}
standins_up() { for f in "$ROOT"/stubs/*/up.sh; do [ -f "$f" ] && . "$f"; done; return 0; }
# standins_down: stops the stand-ins that this shell started.
standins_down() { for n in ${STARTED:-}; do kill "$(cat "$RUN/pids/$n")" 2>/dev/null; rm -f "$RUN/pids/$n"; done; return 0; }
