#!/usr/bin/env python3
# Local stand-in for the quote service the stock helper (002_psmget) calls, which cannot be
# reached here. Reached through http_proxy, it gets request lines such as
#   GET http://sg.finance.yahoo.com/d/quotes.csv?s=IBM&f=nl1hgbapvc1kjres&e=.csv HTTP/1.1
# and answers one CSV line for the symbol s with the fields f asks for, in that order, from
# quotes.csv beside it; a symbol not there gets N/A fields.
# Usage: python3 quoteservice.py [PORT (8399)] [LOGFILE]
# Each request's URL is appended to LOGFILE, or printed to stdout when none is given.
import csv, os, re, sys
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import urlsplit, parse_qs

HERE = os.path.dirname(os.path.abspath(__file__))
with open(os.path.join(HERE, "quotes.csv"), newline="") as f:
    QUOTES = {row["s"]: row for row in csv.DictReader(f)}
TEXT = ("n", "s")
LOG = sys.argv[2] if len(sys.argv) > 2 else None


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def do_GET(self):
        if LOG:
            with open(LOG, "a") as log:
                log.write(self.path + "\n")
        else:
            print(self.path, flush=True)
        query = parse_qs(urlsplit(self.path).query)
        symbol = query.get("s", [""])[0]
        row = QUOTES.get(symbol, {"s": symbol})
        fields = []
        for code in re.findall(r"[a-z]\d?", query.get("f", [""])[0]):
            value = row.get(code, "N/A")
            fields.append('"%s"' % value if code in TEXT and value != "N/A" else value)
        body = (",".join(fields) + "\r\n").encode()
        self.send_response(200)
        self.send_header("Content-Type", "text/csv")
        self.send_header("Content-Length", str(len(body)))
        self.send_header("Connection", "close")
        self.end_headers()
        self.wfile.write(body)
        self.close_connection = True

    def log_message(self, *args):
        pass


port = int(sys.argv[1]) if len(sys.argv) > 1 else 8399
HTTPServer(("127.0.0.1", port), Handler).serve_forever()
