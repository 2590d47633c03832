#!/usr/bin/env python3
"""Stand-in for the receipt printer on TCP (port 9100) that 005_Custom drives for 008_LanviRa's type 4 jobs.
A plain device: it takes each frame STX, 2-digit id, '0', command, 2-digit check, ETX; checks the check value
((0x30 + both id bytes + every command byte) mod 100); answers ACK (0x06) for a good frame, NAK (0x15) for a bad one;
and appends each frame it received to <data folder>/printer.jsonl (one JSON object a line) for the tests to read.
Usage: printer.py <data folder> [port]"""
import json, os, socketserver, sys, threading

DATA = sys.argv[1] if len(sys.argv) > 1 else os.path.join(os.path.dirname(os.path.abspath(__file__)), 'data')
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 9100
STX, ETX, ACK, NAK = 0x02, 0x03, 0x06, 0x15
LOCK = threading.Lock()
COUNT = [0]


def check(frame):
    """frame: the bytes from STX to ETX inclusive. True when the layout and the check value hold."""
    if len(frame) < 7 or frame[0] != STX or frame[-1] != ETX:
        return False
    msg_id, sep, command, cc = frame[1:3], frame[3], frame[4:-3], frame[-3:-1]
    if not (msg_id.isdigit() and cc.isdigit()) or sep != 0x30:
        return False
    return (0x30 + sum(msg_id) + sum(command)) % 100 == int(cc)


def journal(conn, frame, ok):
    entry = {'conn': conn, 'ok': ok, 'frame': frame.decode('latin-1')}
    if ok:
        entry.update(id=frame[1:3].decode(), command=frame[4:-3].decode('latin-1'), check=frame[-3:-1].decode())
    with LOCK:
        os.makedirs(DATA, exist_ok=True)
        with open(os.path.join(DATA, 'printer.jsonl'), 'a', encoding='utf-8') as fh:
            fh.write(json.dumps(entry) + '\n')


class Handler(socketserver.BaseRequestHandler):
    def handle(self):
        with LOCK:
            COUNT[0] += 1
            conn = "%d-%d" % (os.getpid(), COUNT[0])
        buf = b''
        while True:
            data = self.request.recv(4096)
            if not data:
                return
            buf += data
            while ETX in buf:
                end = buf.index(ETX) + 1
                frame, buf = buf[:end], buf[end:]
                ok = check(frame)
                journal(conn, frame, ok)
                self.request.sendall(bytes([ACK if ok else NAK]))


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


Server(('127.0.0.1', PORT), Handler).serve_forever()
