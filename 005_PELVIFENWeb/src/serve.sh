#!/bin/sh
# Serves an install folder's Web/ at http://127.0.0.1:PORT/Default.aspx: nginx in front of
# Mono's FastCGI server, both on this machine only. Stops, with both servers, on Ctrl-C or TERM.
# usage: serve.sh WEB_FOLDER [PORT]    (PORT defaults to 8080)
set -e
web=$(cd "$1" && pwd)
port=${2:-8080}
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
user $(id -un);
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    include /etc/nginx/mime.types;
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    server {
        listen 127.0.0.1:$port;
        root $web;
        index Default.aspx;
        location ~* \.(css|js|gif|png|jpg)\$ { }
        location / {
            include /etc/nginx/fastcgi.conf;
            fastcgi_param PATH_INFO "";
            fastcgi_pass unix:$run/fastcgi.sock;
        }
    }
}
CONF
# The code joins paths with backslashes.
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$web" /socket=unix:"$run/fastcgi.sock" &
fastcgi=$!
nginx -c "$run/nginx.conf" &
nginx=$!
trap 'kill $fastcgi $nginx 2>/dev/null; wait; rm -rf "$run"; exit 0' INT TERM
echo "Serving $web at http://127.0.0.1:$port/Default.aspx"
wait
