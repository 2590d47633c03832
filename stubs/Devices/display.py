#!/usr/bin/env python3
"""Stand-in for the terminal displays that 012_WcfBrineTec writes to directly (BWSendMsg; site setting Display_Host).
A plain device on TCP (port 9012): each line "<Indirizzo>\\t<text>\\n" is one text for the display at that terminal
address; it answers "0\\n" (shown) and keeps every text by address in <data folder>/display.json for the tests.
Usage: display.py <data folder> [port]"""
import json, os, socketserver, sys, threading

DATA = sys.argv[1] if len(sys.argv) > 1 else os.path.join(os.path.dirname(os.path.abspath(__file__)), 'data')
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 9012
LOCK = threading.Lock()
SHOWN = {}


class Handler(socketserver.StreamRequestHandler):
    def handle(self):
        for raw in self.rfile:
            line = raw.decode('utf-8', 'replace').rstrip('\r\n')
            addr, sep, text = line.partition('\t')
            if not sep or not addr.strip().isdigit():
                self.wfile.write(b'-1\n')
                continue
            with LOCK:
                SHOWN.setdefault(addr.strip(), []).append(text)
                os.makedirs(DATA, exist_ok=True)
                with open(os.path.join(DATA, 'display.json'), 'w') as fh:
                    json.dump(SHOWN, fh, indent=1)
            self.wfile.write(b'0\n')


socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer(('127.0.0.1', PORT), Handler).serve_forever()
