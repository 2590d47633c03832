#!/usr/bin/env bash
# Installs what is missing, restores and builds every project.
# ./build.sh test [Part ...]: also starts the stand-ins, runs the test projects (all, or those of the parts named) under Mono
# with Xvfb, stops the stand-ins, and exits non-zero when a test fails.
set -euo pipefail
cd "$(dirname "$0")"
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb)
command -v xauth >/dev/null || need+=(xauth)
[ -f /usr/lib/x86_64-linux-gnu/gssntlmssp/gssntlmssp.so ] || [ -n "$(ls /usr/lib/*/gssntlmssp/gssntlmssp.so 2>/dev/null)" ] || need+=(gss-ntlmssp)
/usr/bin/python3 -c 'import aiosmtpd' 2>/dev/null || need+=(python3-aiosmtpd)
command -v locale-gen >/dev/null || need+=(locales)
command -v ip >/dev/null || need+=(iproute2)
command -v xdg-open >/dev/null || need+=(xdg-utils)
command -v trayer >/dev/null || need+=(trayer)
command -v xdotool >/dev/null || need+=(xdotool)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
if ! locale -a 2>/dev/null | grep -qi '^it_IT.utf8$'; then
  grep -q '^it_IT.UTF-8' /etc/locale.gen 2>/dev/null || echo 'it_IT.UTF-8 UTF-8' >>/etc/locale.gen
  locale-gen >/dev/null
fi
export LANG=it_IT.UTF-8 MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
export NTLM_USER_FILE="$PWD/.run/ntlm_user"
mkdir -p .run
echo "WORKGROUP:$(id -un):x" >"$NTLM_USER_FILE"
dotnet build BackEnd.sln -nologo -v q -clp:ErrorsOnly
[ "${1:-}" = test ] || exit 0
shift
. stubs/standins.sh
trap standins_down EXIT
standins_up
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
fail=0 total=0 failed=0 disp=100
for proj in */tests/*.Tests.vbproj */tests/*.Tests.csproj; do
  [ -f "$proj" ] || continue
  part=${proj%%/*}
  if [ $# -gt 0 ]; then
    want=0
    for a in "$@"; do [ "$a" = "$part" ] || [ "$a" = "${part#*_}" ] && want=1; done
    [ $want = 1 ] || continue
  fi
  name=$(basename "${proj%.*}")
  echo "== $name"
  log=.run/last-test.log
  : >$log
  # Each runner's X server takes a display number of its own (the one before may still be going away), and does not reset
  # when its last client leaves: a program that connects during a reset is refused.
  disp=$((disp + 1))
  setsid xvfb-run -a -n $disp -s "-screen 0 1280x1024x24 -noreset" mono "$runner" "$(dirname "$proj")/bin/Debug/net48/$name.dll" -noshadow -diagnostics >$log 2>&1 &
  pid=$! waited=0
  tail -n +1 -f --pid=$pid $log &
  tpid=$!
  # Mono now and then hangs unloading the tests' app domain after they have all finished: after 2 minutes of that the
  # runner is stopped and its summary is made from what it printed (test cases found, failures).
  while kill -0 $pid 2>/dev/null; do
    sleep 5
    grep -q '^  Finished:' $log && ! grep -q 'TEST EXECUTION SUMMARY' $log && waited=$((waited + 5))
    if [ $waited -ge 120 ]; then
      kill -- -$pid 2>/dev/null; sleep 1
      echo "   $name  Total: $(sed -n 's/.*(found \([0-9]*\) test cases).*/\1/p' $log), Errors: 0, Failed: $(grep -c '\[FAIL\]' $log) (runner stopped: it hung after its tests)" | tee -a $log
      break
    fi
  done
  wait $pid || [ $waited -ge 120 ] || fail=1
  wait $tpid || true
  # The next runner's display may take the same number: the old X server must be gone first.
  for _ in $(seq 50); do kill -0 -- -$pid 2>/dev/null || break; sleep 0.2; done
  read -r t f e <<<"$(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \3 \2/p' $log | tail -1)"
  total=$((total + ${t:-0})); failed=$((failed + ${f:-0} + ${e:-0}))
  [ -n "$t" ] || { fail=1; echo "$name: no test summary"; }
done
echo "$((total - failed)) passed, $failed failed"
[ "$failed" -eq 0 ] || fail=1
exit $fail
