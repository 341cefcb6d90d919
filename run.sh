#!/bin/bash
# Installs what is missing, starts the stand-in database, builds, then does what $1 names:
# test (every test, the site's on a new database), sample (001_BulkCopySample), site (002_DaltaNo),
# importer (003_WindowsApplication1, on Xvfb where there is no display).
set -e
cd "$(dirname "$0")"
packages="curl mono-complete xvfb xauth xdotool nginx-light mono-fastcgi-server4 libmono-system-web-mvc3.0-cil"
missing=$(for p in $packages; do dpkg -s $p >/dev/null 2>&1 || echo $p; done)
if [ -n "$missing" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -yq --no-install-recommends $missing
fi
stubs/start-db.sh
dotnet build -v q -nologo Samples.slnx
case "$1" in
    test)
        mariadb -e "DROP DATABASE IF EXISTS DaltaNo"
        002_DaltaNo/site.sh start
        trap '002_DaltaNo/site.sh stop' EXIT
        # -noreset: an X server that resets when its last client leaves refuses the next one now and then.
        xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test --no-build Samples.slnx ;;
    sample) mono 001_BulkCopySample/src/bin/Debug/net48/BulkCopySample.exe ;;
    site) 002_DaltaNo/site.sh start && echo "The site runs at http://127.0.0.1:${PORT:-8080}/" ;;
    importer) $([ -n "$DISPLAY" ] || echo xvfb-run -a) mono 003_WindowsApplication1/src/bin/Debug/net48/WindowsApplication1.exe ;;
esac
