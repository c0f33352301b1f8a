# Stand-in for the hospital's FTP server: pyftpdlib on 127.0.0.1 with one user, answering MKD under a
# missing parent folder as the hospital's server does ("550 The system cannot find the path specified").
import os
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def ftp_MKD(self, path):
        if not os.path.isdir(os.path.dirname(path.rstrip("/"))):
            self.respond("550 The system cannot find the path specified.")
            return
        return super().ftp_MKD(path)


root, port, user, password = sys.argv[1:5]
authorizer = DummyAuthorizer()
authorizer.add_user(user, password, root, perm="elradfmw")
Handler.authorizer = authorizer
FTPServer(("127.0.0.1", int(port)), Handler).serve_forever()
