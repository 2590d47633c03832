# Sourced by stubs/standins.sh: device stand-ins on 127.0.0.1.
start_bg printer 9100 /usr/bin/python3 "$ROOT/stubs/Devices/printer.py" "$RUN/devices" 9100
# 012_WcfBrineTec's terminal displays (BWSendMsg, site setting Display_Host) on 9012.
start_bg display 9012 /usr/bin/python3 "$ROOT/stubs/Devices/display.py" "$RUN/devices" 9012
# 006_BrineTec's badge readers: an SP reader on its own loopback address 127.0.0.2 (control 9013) and a PW1000 reader
# at 10.212.0.2 in the network namespace brinetec_pw, joined to this machine (10.212.0.1) by a veth pair (control 9014).
start_bg sp_reader 9013 /usr/bin/python3 "$ROOT/stubs/Devices/sp_reader.py" "$RUN/devices" 127.0.0.2 9013 127.0.0.1:8080
if ! ip link show bt_pw0 >/dev/null 2>&1 || ! ip netns exec brinetec_pw true 2>/dev/null; then
  ip link del bt_pw0 2>/dev/null || true; ip netns del brinetec_pw 2>/dev/null || true
  ip netns add brinetec_pw && ip link add bt_pw0 type veth peer name bt_pw1 && ip link set bt_pw1 netns brinetec_pw &&
  ip addr add 10.212.0.1/24 dev bt_pw0 && ip link set bt_pw0 up &&
  ip netns exec brinetec_pw ip addr add 10.212.0.2/24 dev bt_pw1 && ip netns exec brinetec_pw ip link set bt_pw1 up &&
  ip netns exec brinetec_pw ip link set lo up
fi
start_bg pw1000_reader 9014 /usr/bin/python3 "$ROOT/stubs/Devices/pw1000_reader.py" "$RUN/devices" brinetec_pw 10.212.0.1:10001 pw1000 9014
