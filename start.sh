#!/usr/bin/env bash
# Builds the page, lays out the web root web/ (bin/App.dll, App_Data/cnmspub.db made from
# db/schema.sql where it is absent) and serves it on 127.0.0.1:PORT (default 8080) through
# nginx and Mono's FastCGI server (on 127.0.0.1:PORT+1). Stop it with Ctrl-C.
set -e
cd "$(dirname "$0")"
port=${1:-8080}
dotnet build src/App.vbproj -c Release -o web/bin
mkdir -p web/App_Data run
[ -f web/App_Data/cnmspub.db ] || sqlite3 web/App_Data/cnmspub.db < db/schema.sql
cat > run/nginx.conf <<CONF
daemon off;
pid $PWD/run/nginx.pid;
error_log $PWD/run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $PWD/web;
        location / {
            fastcgi_pass 127.0.0.1:$((port + 1));
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/:"$PWD/web" /socket=tcp:127.0.0.1:$((port + 1)) &
trap 'kill $! 2>/dev/null' EXIT
nginx -c "$PWD/run/nginx.conf"
