#!/usr/bin/env bash
# Start command: installs what is missing, starts MariaDB with the database and its tables, builds,
# and serves src/ at http://127.0.0.1:8080/ (fastcgi-mono-server4 behind nginx). Logs and PIDs go to run/.
set -e
cd "$(dirname "$0")"
run=$PWD/run
mkdir -p "$run"
which fastcgi-mono-server4 mcs nginx mariadbd >/dev/null || {
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx mariadb-server; }

if ! mariadb-admin ping >/dev/null 2>&1; then
    install -d -o mysql -g mysql /run/mysqld
    mariadbd --user=mysql >"$run/mariadb.log" 2>&1 &
    echo $! >"$run/mariadb.pid"
    until mariadb-admin ping >/dev/null 2>&1; do sleep 1; done
fi
mariadb -e "CREATE DATABASE IF NOT EXISTS pos; CREATE USER IF NOT EXISTS pos@localhost IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@localhost"
mariadb pos <src/App_Data/schema.sql

dotnet build src/App.vbproj >"$run/build.log" || { cat "$run/build.log"; exit 1; }
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
cat >"$run/nginx.conf" <<EOF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $PWD/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
EOF
nginx -c "$run/nginx.conf" -g 'daemon off;' >>"$run/nginx.log" 2>&1 &
for i in $(seq 120); do
    curl -sf -o /dev/null --max-time 60 http://127.0.0.1:8080/Questions/question_setup.aspx && exit 0
    sleep 1
done
echo "The site does not answer: see $run/*.log" >&2
exit 1
