# Sourced by stubs/standins.sh: starts the IIS stand-in (WebHost.exe, see WebHost.vb) over the web services' site folders:
# 013_WcfAldelix2022 on 8013, and 012_WcfBrineTec on 8012 once its site has been built (012_WcfBrineTec/src/bin/WcfBrineTec.dll).
# A virtual display of its own (:113) serves the WinForms program DorveVex.exe that 013's Service Pay jobs start.
webhost_exe="$ROOT/stubs/WebHost/bin/Debug/net48/WebHost.exe"
[ -f "$webhost_exe" ] || dotnet build "$ROOT/stubs/WebHost/WebHost.vbproj" -nologo -v q -clp:ErrorsOnly >/dev/null
if [ ! -e /tmp/.X113-lock ]; then
  nohup Xvfb :113 -nolisten tcp -noreset >"$RUN/logs/xvfb113.log" 2>&1 &
  echo $! >"$RUN/pids/xvfb113"
  STARTED="${STARTED:-} xvfb113"
fi
if [ -f "$ROOT/013_WcfAldelix2022/src/bin/WcfAldelix2022.dll" ]; then
  start_bg webhost013 8013 env DISPLAY=:113 LANG=it_IT.UTF-8 MONO_IOMAP=all mono "$webhost_exe" 8013 "$ROOT/013_WcfAldelix2022/src"
fi
if [ -f "$ROOT/012_WcfBrineTec/src/bin/WcfBrineTec.dll" ]; then
  start_bg webhost012 8012 env DISPLAY=:113 LANG=it_IT.UTF-8 MONO_IOMAP=all mono "$webhost_exe" 8012 "$ROOT/012_WcfBrineTec/src"
fi
