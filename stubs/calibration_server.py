#!/usr/bin/env python3
"""Stand-in for the web server of the calibration records page: serves one page, whatever the path asked.

Usage: calibration_server.py PAGE PORT   (listens on localhost only)
"""
import http.server
import sys

page_file, port = sys.argv[1], int(sys.argv[2])


class Page(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        with open(page_file, "rb") as f:
            body = f.read()
        self.send_response(200)
        self.send_header("Content-Type", "text/html; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


http.server.HTTPServer(("localhost", port), Page).serve_forever()
