"""Stand-in for the elevation web service that IMPALTGH asks, on 127.0.0.1:
GET ?locations=LAT,LNG&key=KEY answers an XML ElevationResponse. An empty key is REQUEST_DENIED;
otherwise the elevation is that of the nearest row of elevation.csv beside this file.
Usage: python3 elevation.py [PORT]; prints the port it listens on."""
import csv
import math
import os
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import parse_qs, urlparse

with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'elevation.csv')) as table:
    POINTS = [tuple(map(float, row)) for row in csv.reader(table)]


def answer(query):
    if not query.get('key', [''])[0]:
        return '<status>REQUEST_DENIED</status>'
    try:
        lat, lng = map(float, query['locations'][0].split(','))
    except (KeyError, ValueError):
        return '<status>INVALID_REQUEST</status>'
    near = min(POINTS, key=lambda p: (p[0] - lat) ** 2 + (p[1] - lng) ** 2)
    metres = 111320 * math.hypot(near[0] - lat, (near[1] - lng) * math.cos(math.radians(lat)))
    return ('<status>OK</status><result><location><lat>%s</lat><lng>%s</lng></location>'
            '<elevation>%s</elevation><resolution>%.1f</resolution></result>') % (lat, lng, near[2], metres)


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        body = ('<?xml version="1.0" encoding="UTF-8"?>\n<ElevationResponse>%s</ElevationResponse>\n'
                % answer(parse_qs(urlparse(self.path).query))).encode('utf-8')
        self.send_response(200)
        self.send_header('Content-Type', 'application/xml; charset=UTF-8')
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)


server = HTTPServer(('127.0.0.1', int(sys.argv[1]) if len(sys.argv) > 1 else 0), Handler)
print(server.server_address[1], flush=True)
server.serve_forever()
