start_bg services 18000 /usr/bin/python3 "$ROOT/stubs/Services/server.py" "$RUN/services" 18000
