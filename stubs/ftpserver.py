#!/usr/bin/python3
# STAND-IN for the FTP servers of the code's ftp:// addresses (downloads.example, live-server.example):
# pyftpdlib serving one folder to one user, with explicit TLS (AUTH TLS) on the certificate given, which it
# requires for the login and the data.
# Usage: ftpserver.py ADDRESS PORT FOLDER USER PASSWORD CERT KEY
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import TLS_FTPHandler
from pyftpdlib.servers import FTPServer

address, port, folder, user, password, cert, key = sys.argv[1:8]
authorizer = DummyAuthorizer()
authorizer.add_user(user, password, folder, perm='elradfmwMT')
TLS_FTPHandler.certfile, TLS_FTPHandler.keyfile, TLS_FTPHandler.authorizer = cert, key, authorizer
TLS_FTPHandler.tls_control_required = TLS_FTPHandler.tls_data_required = True
FTPServer((address, int(port)), TLS_FTPHandler).serve_forever()
