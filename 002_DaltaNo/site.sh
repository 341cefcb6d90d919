#!/bin/bash
# "start" runs the site in Debian's fastcgi-mono-server4 on 127.0.0.1:9000 behind nginx on
# http://127.0.0.1:${PORT:-8080}/ and waits for its first page; "stop" stops both.
run=/tmp/daltano-site
case "$1" in
start)
    "$0" stop 2>/dev/null
    mkdir -p $run
    # Entity Framework makes its history table with NVARCHAR columns, which MariaDB keeps in utf8mb3,
    # a name that MySql.Data 6.9 can't read when the site starts again on that database.
    mariadb -e "ALTER TABLE IF EXISTS DaltaNo.__MigrationHistory CONVERT TO CHARACTER SET utf8mb4"
    site="$(cd "$(dirname "$0")" && pwd)/src"
    cat >$run/nginx.conf <<END
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    server {
        listen 127.0.0.1:${PORT:-8080};
        root $site;
        location / {
            include /etc/nginx/fastcgi.conf;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
END
    setsid fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:9000 \
        >$run/fastcgi.log 2>&1 </dev/null &
    echo $! >$run/fastcgi.pid
    nginx -c $run/nginx.conf
    curl -sf -o /dev/null --retry 60 --retry-delay 1 --retry-all-errors http://127.0.0.1:${PORT:-8080}/
    ;;
stop)
    for pid in $(cat $run/nginx.pid $run/fastcgi.pid); do
        kill $pid && tail --pid=$pid -f /dev/null
    done
    ;;
esac
