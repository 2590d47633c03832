# Sourced by stubs/standins.sh: device stand-ins on 127.0.0.1.
start_bg printer 9100 /usr/bin/python3 "$ROOT/stubs/Devices/printer.py" "$RUN/devices" 9100
