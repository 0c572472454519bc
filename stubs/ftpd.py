"""Stand-in for the FTP server that PELROTOR uploads to: Debian's pyftpdlib on 127.0.0.1, serving
FOLDER to the plug-in's login. It adds one thing that pyftpdlib lacks: NLST of a pattern, such as
DADOSINS/V5A000123*.*, lists the matching names.
Usage: /usr/bin/python3 ftpd.py FOLDER [PORT]; prints the port it listens on."""
import fnmatch
import glob
import os
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def ftp_NLST(self, path):
        folder, pattern = os.path.split(path)
        if not glob.has_magic(pattern):
            return super().ftp_NLST(path)
        try:
            names = sorted(fnmatch.filter(self.fs.listdir(folder), pattern))
        except OSError as err:
            self.respond('550 %s.' % err.strerror)
            return None
        self.push_dtp_data(''.join(name + '\r\n' for name in names).encode('utf8'), cmd='NLST')
        return path


Handler.authorizer = DummyAuthorizer()
Handler.authorizer.add_user('FTP_USER_PLACEHOLDER', 'FTP_PASSWORD_PLACEHOLDER', sys.argv[1], perm='elradfmw')
server = FTPServer(('127.0.0.1', int(sys.argv[2]) if len(sys.argv) > 2 else 0), Handler)
print(server.address[1], flush=True)
server.serve_forever()
