#!/bin/bash
# Builds and starts the site on 127.0.0.1:PORT (default 8080); the database and the mail folder are in DATA (default data/).
# Usage: bash start.sh [PORT] [DATA]
set -e
cd "$(dirname "$0")"
PORT=${1:-8080}
DATA=$(realpath -m "${2:-data}")
SITE=$PWD/src
dotnet build src/App.vbproj -nologo -v q
mkdir -p "$DATA/mail" "$DATA/nginx"
[ -f "$DATA/security.db" ] || sqlite3 "$DATA/security.db" < src/App_Data/Schema.sql
cat > "$DATA/nginx/nginx.conf" <<CONF
daemon off; pid $DATA/nginx/nginx.pid; error_log $DATA/nginx/error.log; user root;
events {}
http {
    access_log off; client_body_temp_path $DATA/nginx/body; fastcgi_temp_path $DATA/nginx/fastcgi;
    proxy_temp_path $DATA/nginx/proxy; uwsgi_temp_path $DATA/nginx/uwsgi; scgi_temp_path $DATA/nginx/scgi;
    server {
        listen 127.0.0.1:$PORT;
        location / {
            root $SITE; include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass unix:$DATA/nginx/fastcgi.sock;
        }
    }
}
CONF
cd "$DATA"
rm -f nginx/fastcgi.sock
fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=unix:"$DATA/nginx/fastcgi.sock" &
trap 'kill $! 2>/dev/null' EXIT
echo "Sign in: http://127.0.0.1:$PORT/signin.axd?UserID=...&PasswordListID=... (see the README)"
nginx -c "$DATA/nginx/nginx.conf"
