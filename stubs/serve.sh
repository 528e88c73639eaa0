#!/usr/bin/env bash
# Stand-in for the download server downloads.navigation-suite.example: builds the setup stand-in
# (stubs/qv73_setup), lays it out as software/qv7/qv73_setup.exe in a folder, points the host name
# at this machine in /etc/hosts, makes a certificate for it that the machine and Mono trust (once,
# in /usr/local/share/ca-certificates) and serves the folder over HTTPS on 127.0.0.1:443 until
# stopped. Needs root.
# Usage: bash stubs/serve.sh [FOLDER]
set -e
here=$(cd "$(dirname "$0")" && pwd)
www=${1:-$(mktemp -d)}
dotnet build "$here/qv73_setup" -o "$here/qv73_setup/bin/out" >&2
mkdir -p "$www/software/qv7"
cp "$here/qv73_setup/bin/out/qv73_setup.exe" "$www/software/qv7/qv73_setup.exe"
grep -q ' downloads.navigation-suite.example$' /etc/hosts || echo '127.0.0.1 downloads.navigation-suite.example' >> /etc/hosts
crt=/usr/local/share/ca-certificates/downloads.navigation-suite.example.crt
key=/etc/ssl/private/downloads.navigation-suite.example.key
if [ ! -f "$crt" ] || [ ! -f "$key" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=downloads.navigation-suite.example \
        -addext subjectAltName=DNS:downloads.navigation-suite.example -keyout "$key" -out "$crt" 2>/dev/null
    update-ca-certificates >&2
fi
exec python3 -c '
import functools, http.server, ssl, sys
server = http.server.ThreadingHTTPServer(("127.0.0.1", 443), functools.partial(http.server.SimpleHTTPRequestHandler, directory=sys.argv[1]))
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(sys.argv[2], sys.argv[3])
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()' "$www" "$crt" "$key"
