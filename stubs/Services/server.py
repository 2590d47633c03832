#!/usr/bin/env python3
"""Stand-in for the outside HTTP services the parts call (payments, platforms, push, SMS, sports bodies, Gympass,
print queue): one server on 127.0.0.1:18000, one route module a service in this folder. A module names its PREFIX,
keeps its state in the dict STATE and answers with handle(method, path, query, headers, body) -> (status, type, body).
After each request a module's STATE is written to <data folder>/<module>.json, so tests read what a service was sent."""
import importlib.util, json, os, sys, threading, urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

HERE = os.path.dirname(os.path.abspath(__file__))
DATA = sys.argv[1] if len(sys.argv) > 1 else os.path.join(HERE, 'data')
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 18000
LOCK = threading.Lock()
MODULES = []
for f in sorted(os.listdir(HERE)):
    if f.endswith('.py') and f != 'server.py':
        spec = importlib.util.spec_from_file_location(f[:-3], os.path.join(HERE, f))
        m = importlib.util.module_from_spec(spec)
        spec.loader.exec_module(m)
        MODULES.append(m)


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def route(self):
        url = urllib.parse.urlsplit(self.path)
        body = self.rfile.read(int(self.headers.get('Content-Length') or 0))
        query = dict(urllib.parse.parse_qsl(url.query, keep_blank_values=True))
        for m in MODULES:
            if url.path.lower().startswith(m.PREFIX.lower()):
                with LOCK:
                    status, ctype, out = m.handle(self.command, url.path[len(m.PREFIX):], query, self.headers, body)
                    os.makedirs(DATA, exist_ok=True)
                    with open(os.path.join(DATA, m.__name__ + '.json'), 'w') as fh:
                        json.dump(m.STATE, fh, indent=1, default=str)
                break
        else:
            status, ctype, out = 404, 'text/plain', 'no such service'
        out = out.encode('utf-8') if isinstance(out, str) else out
        self.send_response(status)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(out)))
        self.end_headers()
        self.wfile.write(out)

    do_GET = do_POST = do_PUT = do_DELETE = route

    def log_message(self, *a):
        pass


ThreadingHTTPServer(('127.0.0.1', PORT), Handler).serve_forever()
