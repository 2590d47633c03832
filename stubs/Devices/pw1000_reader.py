#!/usr/bin/env python3
"""Stand-in for a PW1000 badge reader behind 006_BrineTec (TipoDevice.PW1000). A plain device with its own address in
a network namespace of the project (brinetec_pw, address 10.212.0.2, made by stubs/Devices/up.sh), since the gateway
itself listens on port 10001 of this machine while it reaches the reader on <reader ip>:10001:
- inside the namespace it takes commands on TCP 10001: answers the status request STX "17" ETX with STX "17" ETX and
  any other command with STX "06" ETX, and keeps each command it got;
- it sends the gateway (http://<gateway>/<httpurl>/?...) a badge read as the reader does: "ev=2M|<n>|H|0|0|<8 hex>";
- it keeps every command, request and reply in <data folder>/pw1000_reader.json.
A control port on 127.0.0.1 (default 9014) lets a test act as the person at the reader:
GET /push?code=<8 hex digits> sends one badge read.
Usage: pw1000_reader.py <data folder> [namespace] [gateway host:port] [httpurl] [control port]"""
import ctypes, http.client, json, os, socket, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit, parse_qsl, quote

DATA = sys.argv[1] if len(sys.argv) > 1 else os.path.join(os.path.dirname(os.path.abspath(__file__)), 'data')
NS = sys.argv[2] if len(sys.argv) > 2 else 'brinetec_pw'
GW = sys.argv[3] if len(sys.argv) > 3 else '10.212.0.1:10001'
URL = sys.argv[4] if len(sys.argv) > 4 else 'pw1000'
CTL = int(sys.argv[5]) if len(sys.argv) > 5 else 9014
LOCK = threading.Lock()
STATE = {'commands': [], 'sent': [], 'received': []}
LIBC = ctypes.CDLL(None, use_errno=True)
CLONE_NEWNET = 0x40000000


def save():
    os.makedirs(DATA, exist_ok=True)
    with open(os.path.join(DATA, 'pw1000_reader.json'), 'w') as fh:
        json.dump(STATE, fh, indent=1)


def enter_ns():
    """Moves the calling thread into the reader's network namespace; sockets it makes then live there."""
    fd = os.open('/var/run/netns/' + NS, os.O_RDONLY)
    if LIBC.setns(fd, CLONE_NEWNET) != 0:
        raise OSError(ctypes.get_errno(), 'setns')
    os.close(fd)


def serve_device():
    enter_ns()
    srv = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    srv.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    srv.bind(('0.0.0.0', 10001))
    srv.listen(8)
    while True:
        conn, _ = srv.accept()
        conn.settimeout(0.5)
        data = b''
        try:
            while not data.endswith(b'\x03'):
                chunk = conn.recv(1024)
                if not chunk:
                    break
                data += chunk
        except socket.timeout:
            pass
        text = data.decode('utf-8', 'replace')
        conn.sendall(b'\x0217\x03' if text == '\x0217\x03' else b'\x0206\x03')
        conn.close()
        with LOCK:
            STATE['commands'].append(text)
            save()


def do_push(path):
    enter_ns()
    host, port = GW.split(':')
    try:
        c = http.client.HTTPConnection(host, int(port), timeout=30)
        c.request('GET', path)
        body = c.getresponse().read().decode('utf-8', 'replace')
        c.close()
    except Exception as e:
        body = 'ERROR ' + str(e)
    with LOCK:
        STATE['received'].append(body)
        save()


class Control(BaseHTTPRequestHandler):
    def do_GET(self):
        url = urlsplit(self.path)
        q = dict(parse_qsl(url.query))
        if url.path == '/push':
            path = '/%s/?%s' % (URL, quote('ev=2M|1|H|0|0|' + q.get('code', ''), safe='=|'))
            with LOCK:
                STATE['sent'].append(path)
                save()
            threading.Thread(target=do_push, args=(path,), daemon=True).start()
            out = b'queued'
        else:
            out = json.dumps(STATE).encode()
        self.send_response(200)
        self.send_header('Content-Length', str(len(out)))
        self.end_headers()
        self.wfile.write(out)

    def log_message(self, *a):
        pass


save()
threading.Thread(target=serve_device, daemon=True).start()
ThreadingHTTPServer(('127.0.0.1', CTL), Control).serve_forever()
