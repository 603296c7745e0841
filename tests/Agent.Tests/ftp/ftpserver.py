# Test FTP server for the Agent tests: Debian's python3-pyftpdlib, listening on 127.0.0.1.
# One login (ftpuser / ftppass) with full rights over the root folder; no anonymous login.
import os
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer

PORT = int(os.environ.get("AGENT_FTP_PORT", "2121"))
ROOT = os.environ.get("AGENT_FTP_ROOT", "/tmp/Agent.ftp")

if __name__ == "__main__":
    os.makedirs(ROOT, exist_ok=True)
    authorizer = DummyAuthorizer()
    authorizer.add_user("ftpuser", "ftppass", ROOT, perm="elradfmwMT")
    handler = FTPHandler
    handler.authorizer = authorizer
    server = FTPServer(("127.0.0.1", PORT), handler)
    print("FTP test server on 127.0.0.1:%d, root %s" % (PORT, ROOT), flush=True)
    server.serve_forever()
