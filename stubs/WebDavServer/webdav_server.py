#!/usr/bin/env python3
"""Stand-in for the cloud WebDAV services that part 046 (File Scheduler) uploads to: a small WebDAV server
on this machine that answers the one method the part sends, PUT, with HTTP Basic authentication.

usage: python3 webdav_server.py <port> <folder> <user> <password>

A PUT of /a/b/name (body plain or chunked) stores the bytes as <folder>/a/b/name: 201 Created for a new
file, 204 No Content when it replaces one, 409 Conflict when the collection /a/b does not exist, 401 with a
Basic challenge when the credentials are missing or wrong. It listens on 127.0.0.1 only and runs until killed.
"""
import base64
import os
import sys
import urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def log_message(self, fmt, *args):
        sys.stderr.write('%s %s\n' % (self.command, fmt % args))

    def answer(self, code, headers=()):
        self.send_response(code)
        for name, value in headers:
            self.send_header(name, value)
        self.send_header('Content-Length', '0')
        self.end_headers()

    def read_body(self):
        if 'chunked' in self.headers.get('Transfer-Encoding', '').lower():
            data = bytearray()
            while True:
                size = int(self.rfile.readline().split(b';')[0].strip() or b'0', 16)
                if size == 0:
                    while self.rfile.readline() not in (b'\r\n', b'\n', b''):
                        pass
                    return bytes(data)
                data += self.rfile.read(size)
                self.rfile.readline()
        return self.rfile.read(int(self.headers.get('Content-Length', '0')))

    def authorised(self):
        expected = base64.b64encode(('%s:%s' % (self.server.user, self.server.password)).encode()).decode()
        return self.headers.get('Authorization', '') == 'Basic ' + expected

    def do_PUT(self):
        body = self.read_body()
        if not self.authorised():
            self.answer(401, [('WWW-Authenticate', 'Basic realm="webdav"')])
            return
        path = urllib.parse.unquote(urllib.parse.urlparse(self.path).path).lstrip('/')
        target = os.path.normpath(os.path.join(self.server.folder, path))
        if not target.startswith(self.server.folder + os.sep) or not os.path.isdir(os.path.dirname(target)):
            self.answer(409)
            return
        existed = os.path.exists(target)
        with open(target, 'wb') as f:
            f.write(body)
        self.answer(204 if existed else 201)


def main():
    port, folder, user, password = int(sys.argv[1]), os.path.abspath(sys.argv[2]), sys.argv[3], sys.argv[4]
    server = ThreadingHTTPServer(('127.0.0.1', port), Handler)
    server.folder, server.user, server.password = folder, user, password
    server.serve_forever()


if __name__ == '__main__':
    main()
