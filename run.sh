#!/usr/bin/env bash
# bash run.sh start: installs what is missing, starts PostgreSQL, creates the database, builds and
#                    serves the application on http://127.0.0.1:8080 (fastcgi-mono-server4 behind nginx).
# bash run.sh test:  the same, then runs the tests.
# bash run.sh stop:  stops the web servers and PostgreSQL.
set -euo pipefail
cd "$(dirname "$0")"
root=$(pwd)
packages="mono-runtime libmono-system-web4.0-cil libmono-system-data4.0-cil mono-fastcgi-server4 nginx-light postgresql poppler-utils"

postgresql() {
    pg_ctlcluster $(pg_lsclusters -h | head -n 1 | cut -d ' ' -f 1,2) "$1" || true
}

stop_web() {
    if [ -f /tmp/radiology-nginx.pid ]; then nginx -c /tmp/radiology-nginx.conf -s stop || true; sleep 1; fi
    pkill -f fastcgi-mono-server4 || true
}

start() {
    if ! dpkg -s $packages > /dev/null 2>&1; then
        apt-get update
        DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
    fi
    postgresql start
    if ! runuser -u postgres -- psql -tAc "SELECT 1 FROM pg_database WHERE datname = 'cas'" | grep -q 1; then
        runuser -u postgres -- psql -c "CREATE ROLE cas LOGIN PASSWORD 'cas'"
        runuser -u postgres -- createdb -O cas cas
        PGPASSWORD=cas psql -h localhost -U cas -d cas -q -f db/schema.sql
    fi
    dotnet build src/App.vbproj
    stop_web
    fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > /tmp/radiology-fastcgi.log 2>&1 &
    cat > /tmp/radiology-nginx.conf <<CONF
pid /tmp/radiology-nginx.pid;
error_log /tmp/radiology-nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    nginx -c /tmp/radiology-nginx.conf
    for i in $(seq 60); do
        if curl -sf http://127.0.0.1:8080/SignIn.axd > /dev/null; then return 0; fi
        sleep 1
    done
    echo "the application did not answer on 127.0.0.1:8080" >&2
    return 1
}

case "${1:-}" in
    start) start ;;
    test) start && dotnet test tests ;;
    stop) stop_web && postgresql stop ;;
    *) echo "usage: bash run.sh start|test|stop" >&2; exit 2 ;;
esac
