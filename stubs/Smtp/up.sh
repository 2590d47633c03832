start_bg smtp 2525 /usr/bin/python3 "$ROOT/stubs/Smtp/smtp.py" "$RUN/mail" 2525
