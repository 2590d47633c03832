#!/usr/bin/env python3
"""Stand-in for an SP badge reader behind 006_BrineTec (TipoDevice.SP). A plain device with its own loopback
address (default 127.0.0.2, the reader's Indirizzo_IP in Dettaglio_Terminali):
- serves GET http://<reader ip>/keepalive_req.cgi on port 80 with the credentials admin/admin (Basic, after a 401),
  and then sends a keepalive to the gateway, as the reader does when asked for one;
- sends the gateway (http://127.0.0.1:8080/) what a reader sends, from its own address: "online" with a badge code
  (the reply is held by the gateway until it has a command for this reader), "keepalive" and "batch";
- keeps every request it sent and every reply body it got in <data folder>/sp_reader.json.
A control port on 127.0.0.1 (default 9013) lets a test act as the person at the reader:
GET /push?kind=online&code=<badge>&id=<address> (also kind=keepalive|batch; query=<text> sends that query string as the
online request's own); the push runs in the background.
Usage: sp_reader.py <data folder> [reader ip] [control port] [gateway host:port]"""
import base64, http.client, json, os, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit, parse_qsl

DATA = sys.argv[1] if len(sys.argv) > 1 else os.path.join(os.path.dirname(os.path.abspath(__file__)), 'data')
IP = sys.argv[2] if len(sys.argv) > 2 else '127.0.0.2'
CTL = int(sys.argv[3]) if len(sys.argv) > 3 else 9013
GW = sys.argv[4] if len(sys.argv) > 4 else '127.0.0.1:8080'
LOCK = threading.Lock()
STATE = {'probes': 0, 'sent': [], 'received': []}
AUTH = 'Basic ' + base64.b64encode(b'admin:admin').decode()


def save():
    os.makedirs(DATA, exist_ok=True)
    with open(os.path.join(DATA, 'sp_reader.json'), 'w') as fh:
        json.dump(STATE, fh, indent=1)


def push(kind, path):
    host, port = GW.split(':')
    with LOCK:
        STATE['sent'].append({'kind': kind, 'path': path})
        save()
    try:
        c = http.client.HTTPConnection(host, int(port), timeout=120, source_address=(IP, 0))
        c.request('GET', path)
        body = c.getresponse().read().decode('utf-8', 'replace')
        c.close()
    except Exception as e:
        body = 'ERROR ' + str(e)
    with LOCK:
        STATE['received'].append({'kind': kind, 'body': body})
        save()


def start_push(kind, code='', ident='1', query=None):
    if kind == 'online':
        path = '/online.cgi?' + (query if query is not None else 'trsn=0,0,0,0,%s&id=%s&' % (code, ident))
    elif kind == 'batch':
        path = '/batch.cgi?id=%s&' % ident
    else:
        path = '/keepalive.cgi?id=%s&' % ident
    threading.Thread(target=push, args=(kind, path), daemon=True).start()


class Device(BaseHTTPRequestHandler):
    def do_GET(self):
        if not self.path.startswith('/keepalive_req.cgi'):
            self.send_error(404)
            return
        if self.headers.get('Authorization') != AUTH:
            self.send_response(401)
            self.send_header('WWW-Authenticate', 'Basic realm="SP"')
            self.send_header('Content-Length', '0')
            self.end_headers()
            return
        out = b'OK\n'
        self.send_response(200)
        self.send_header('Content-Length', str(len(out)))
        self.end_headers()
        self.wfile.write(out)
        with LOCK:
            STATE['probes'] += 1
            save()
        start_push('keepalive')

    def log_message(self, *a):
        pass


class Control(BaseHTTPRequestHandler):
    def do_GET(self):
        url = urlsplit(self.path)
        q = dict(parse_qsl(url.query))
        if url.path == '/push':
            start_push(q.get('kind', 'online'), q.get('code', ''), q.get('id', '1'), q.get('query'))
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
threading.Thread(target=ThreadingHTTPServer((IP, 80), Device).serve_forever, daemon=True).start()
ThreadingHTTPServer(('127.0.0.1', CTL), Control).serve_forever()
