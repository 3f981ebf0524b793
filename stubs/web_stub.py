#!/usr/bin/env python3
"""Stand-in web server for tests and manual runs (not part of the product).

One small http.server that plays the outside web services the product calls:
REST/JSON and SOAP/XML services, OData feeds (pages linked by @odata.nextLink), and the
webhook / Teams endpoints the delivery posts to. It serves only what the test put in a folder
and records every POST/PUT/PATCH/DELETE it receives. HTTP by default, HTTPS with --https.

Usage:
  python3 stubs/web_stub.py --root DIR [--record DIR] [--port N | --port 0 --port-file F]
                            [--https --cert CERT.pem --key KEY.pem] [--host 127.0.0.1]

Answers (from --root, nothing canned):
  GET /a/b?x=1      -> file DIR/a/b__x=1 if it exists (query: chars other than
                       [A-Za-z0-9._=-] become '_'), else file DIR/a/b.
  POST/PUT/... /a/b -> recorded, then the same file look-up; without a file: 200, empty body.
  DIR/a/b.status    -> optional; its number is the HTTP status sent for /a/b (e.g. 500).
  Content-Type: from the extension (.json/.xml/.txt/.html), else sniffed ({ or [ json, < xml).
  A path without any file: 404.
Recording (--record DIR): one file per request, NNNNNN-METHOD.json, written whole (tmp+rename):
  {"seq", "method", "path", "query", "headers": {..}, "body": text, "body_base64": ...}
"""
import argparse
import base64
import http.server
import itertools
import json
import os
import re
import socketserver
import ssl
import threading
import urllib.parse

_seq = itertools.count(1)
_seq_lock = threading.Lock()


class StubHandler(http.server.BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    root = "."
    record = None

    def log_message(self, fmt, *args):  # keep test output quiet
        pass

    def _resolve(self):
        parsed = urllib.parse.urlsplit(self.path)
        rel = urllib.parse.unquote(parsed.path).lstrip("/")
        base = os.path.realpath(os.path.join(self.root, rel))
        root = os.path.realpath(self.root)
        if base != root and not base.startswith(root + os.sep):
            return None, parsed
        candidates = []
        if parsed.query:
            candidates.append(base + "__" + re.sub(r"[^A-Za-z0-9._=-]", "_", urllib.parse.unquote(parsed.query)))
        candidates.append(base)
        for c in candidates:
            if os.path.isfile(c):
                return c, parsed
        return None, parsed

    def _status_for(self, parsed, default):
        rel = urllib.parse.unquote(parsed.path).lstrip("/")
        status_file = os.path.join(self.root, rel + ".status")
        if os.path.isfile(status_file):
            with open(status_file) as f:
                return int(f.read().strip() or default)
        return default

    def _send(self, status, body, content_type):
        self.send_response(status)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        if self.command != "HEAD":
            self.wfile.write(body)

    def _answer(self, found_default):
        path, parsed = self._resolve()
        if path is None:
            status = self._status_for(parsed, found_default)
            self._send(status, b"not found" if status == 404 else b"", "text/plain")
            return
        with open(path, "rb") as f:
            body = f.read()
        ext = os.path.splitext(path)[1].lower()
        ctype = {".json": "application/json", ".xml": "text/xml; charset=utf-8", ".txt": "text/plain",
                 ".html": "text/html", ".csv": "text/csv"}.get(ext)
        if ctype is None:
            head = body.lstrip()[:1]
            ctype = "application/json" if head in (b"{", b"[") else "text/xml; charset=utf-8" if head == b"<" else "application/octet-stream"
        self._send(self._status_for(parsed, 200), body, ctype)

    def _record(self):
        length = int(self.headers.get("Content-Length") or 0)
        body = self.rfile.read(length) if length else b""
        if self.record:
            with _seq_lock:
                seq = next(_seq)
            parsed = urllib.parse.urlsplit(self.path)
            entry = {"seq": seq, "method": self.command, "path": parsed.path, "query": parsed.query,
                     "headers": {k: v for k, v in self.headers.items()},
                     "body": body.decode("utf-8", "replace"),
                     "body_base64": base64.b64encode(body).decode("ascii")}
            name = os.path.join(self.record, "%06d-%s.json" % (seq, self.command))
            with open(name + ".tmp", "w") as f:
                json.dump(entry, f, indent=1)
            os.replace(name + ".tmp", name)

    def do_GET(self):
        self._answer(404)

    def do_HEAD(self):
        self._answer(404)

    def _write_method(self):
        self._record()
        self._answer(200)

    do_POST = do_PUT = do_PATCH = do_DELETE = _write_method


class ThreadingServer(socketserver.ThreadingMixIn, http.server.HTTPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    p = argparse.ArgumentParser(description="Stand-in web server (files + recording) for tests")
    p.add_argument("--root", required=True)
    p.add_argument("--record")
    p.add_argument("--host", default="127.0.0.1")
    p.add_argument("--port", type=int, default=8088)
    p.add_argument("--port-file")
    p.add_argument("--https", action="store_true")
    p.add_argument("--cert")
    p.add_argument("--key")
    a = p.parse_args()
    StubHandler.root = os.path.abspath(a.root)
    if a.record:
        os.makedirs(a.record, exist_ok=True)
        StubHandler.record = os.path.abspath(a.record)
    server = ThreadingServer((a.host, a.port), StubHandler)
    if a.https:
        ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
        ctx.load_cert_chain(a.cert, a.key)
        server.socket = ctx.wrap_socket(server.socket, server_side=True)
    port = server.server_address[1]
    if a.port_file:
        with open(a.port_file + ".tmp", "w") as f:
            f.write(str(port))
        os.replace(a.port_file + ".tmp", a.port_file)
    print("web_stub listening on %s://%s:%d root=%s" % ("https" if a.https else "http", a.host, port, StubHandler.root), flush=True)
    try:
        server.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    main()
