#!/usr/bin/env bash
# Stand-in for the vendor's FTP server (see README): zips the placeholder debug binaries in
# debugbins/ into support/tools/debugtools/LatestDebugBins.zip of a fresh folder and serves it
# with Debian's pyftpdlib (anonymous, read-only) on port 21 until stopped.
# ftp.vendor.example must resolve to this machine (a line "127.0.0.1 ftp.vendor.example" in /etc/hosts).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(mktemp -d)
mkdir -p "$root/support/tools/debugtools"
(cd "$here/debugbins" && /usr/bin/python3 -c '
import os, sys, zipfile
with zipfile.ZipFile(sys.argv[1], "w") as z:
    for d, _, files in sorted(os.walk(".")):
        for f in sorted(files):
            z.write(os.path.join(d, f), os.path.relpath(os.path.join(d, f), "."))
' "$root/support/tools/debugtools/LatestDebugBins.zip")
exec /usr/bin/python3 -m pyftpdlib -p 21 -d "$root"
