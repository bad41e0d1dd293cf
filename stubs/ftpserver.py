"""FTP server stand-in for the hospital's IIS FTP server (python3-pyftpdlib).

Serves the folder given as the first argument on 127.0.0.1:2121 to the user and password of the
hospital's settings row, and, as IIS does, answers a MKD whose parent folder is missing with
"550 The system cannot find the path specified." so that the page makes the parent first.
"""
import os
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class IISLikeHandler(FTPHandler):
    def ftp_MKD(self, path):
        if not os.path.isdir(os.path.dirname(path.rstrip('/'))):
            self.respond('550 The system cannot find the path specified.')
            return
        return super().ftp_MKD(path)


root = sys.argv[1]
os.makedirs(root, exist_ok=True)
authorizer = DummyAuthorizer()
authorizer.add_user('ftpuser', 'ftppass', root, perm='elradfmw')
IISLikeHandler.authorizer = authorizer
FTPServer(('127.0.0.1', 2121), IISLikeHandler).serve_forever()
