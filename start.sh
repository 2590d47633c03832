#!/usr/bin/env bash
# ./start.sh Part [args...]: starts the stand-ins (unless already up) and the part as its users run it, under Mono with Xvfb.
# Part is the folder name or the program name (001_RentaFen or RentaFen). The web services (012, 013) are served by
# stubs/WebHost, which the stand-ins start; for them this only starts the stand-ins and waits.
set -euo pipefail
cd "$(dirname "$0")"
part=$(ls -d *_"${1#*_}" 2>/dev/null | head -1); shift
export LANG=it_IT.UTF-8 MONO_IOMAP=all NTLM_USER_FILE="$PWD/.run/ntlm_user"
mkdir -p .run
echo "WORKGROUP:$(id -un):x" >"$NTLM_USER_FILE"
. stubs/standins.sh
standins_up
proj=$(ls "$part"/src/*.*proj | head -1); exe="$part/src/bin/Debug/net48/$(basename "${proj%.*}").exe"
if [ ! -f "$exe" ] || grep -q "<OutputType>Library" "$proj"; then echo "$part is served by stubs/WebHost; stand-ins up, Ctrl-C stops them"; trap standins_down EXIT; while sleep 3600; do :; done; fi
exec xvfb-run -a mono "$exe" "$@"
