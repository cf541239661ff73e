# Stand-in for the vendor's FTP server: Debian's pyftpdlib on 127.0.0.1:21, serving the update
# packages in the folder given, to both user names ValvaTra logs in with.
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer

authorizer = DummyAuthorizer()
for user in ("ftpupdater", "ftp.contoso-health.example|ftpupdater"):
    authorizer.add_user(user, "<FTP_PASSWORD>", sys.argv[1])
FTPHandler.authorizer = authorizer
FTPServer(("127.0.0.1", 21), FTPHandler).serve_forever()
