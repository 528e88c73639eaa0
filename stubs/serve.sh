#!/usr/bin/env bash
# Stand-in for the download server downloads.navigation-suite.example: builds the setup stand-in
# (stubs/qv73_setup), lays it out as software/qv7/qv73_setup.exe in a folder, points the host name
# at this machine in /etc/hosts and serves the folder on 127.0.0.1:80 until stopped. Needs root.
# Usage: bash stubs/serve.sh [FOLDER]
set -e
here=$(cd "$(dirname "$0")" && pwd)
www=${1:-$(mktemp -d)}
dotnet build "$here/qv73_setup" -o "$here/qv73_setup/bin/out" >&2
mkdir -p "$www/software/qv7"
cp "$here/qv73_setup/bin/out/qv73_setup.exe" "$www/software/qv7/qv73_setup.exe"
grep -q ' downloads.navigation-suite.example$' /etc/hosts || echo '127.0.0.1 downloads.navigation-suite.example' >> /etc/hosts
exec python3 -m http.server 80 --bind 127.0.0.1 --directory "$www"
