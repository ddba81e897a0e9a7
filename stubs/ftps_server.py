# Stand-in for the update FTP server, which cannot be had here: Debian's pyftpdlib
# (python3-pyftpdlib, python3-openssl) serving one folder to one login on 127.0.0.1,
# with TLS required on the control and data connections, as Updater asks for.
# Usage: /usr/bin/python3 ftps_server.py PORT FOLDER USER PASSWORD CERTFILE KEYFILE
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import TLS_FTPHandler
from pyftpdlib.servers import FTPServer

port, folder, user, password, certfile, keyfile = sys.argv[1:7]
authorizer = DummyAuthorizer()
authorizer.add_user(user, password, folder)
TLS_FTPHandler.authorizer = authorizer
TLS_FTPHandler.certfile = certfile
TLS_FTPHandler.keyfile = keyfile
TLS_FTPHandler.tls_control_required = True
TLS_FTPHandler.tls_data_required = True
FTPServer(("127.0.0.1", int(port)), TLS_FTPHandler).serve_forever()
