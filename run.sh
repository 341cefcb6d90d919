#!/bin/bash
# Installs what is missing, starts the stand-in database, builds, then does what $1 names:
# test (every test), sample (001_BulkCopySample).
set -e
cd "$(dirname "$0")"
packages="mono-complete mariadb-server xvfb xauth nginx-light mono-fastcgi-server4 libmono-system-web-mvc3.0-cil"
missing=$(for p in $packages; do dpkg -s $p >/dev/null 2>&1 || echo $p; done)
if [ -n "$missing" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -yq --no-install-recommends $missing
fi
stubs/start-db.sh
dotnet build -v q -nologo Samples.slnx
case "$1" in
    test) dotnet test --no-build Samples.slnx ;;
    sample) mono 001_BulkCopySample/src/bin/Debug/net48/BulkCopySample.exe ;;
esac
