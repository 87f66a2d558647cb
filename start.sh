#!/bin/sh
# Builds the site and serves src/ on http://127.0.0.1:$PORT/ (8080 unless set) with Mono's FastCGI
# server behind nginx, until stopped.
set -e
cd "$(dirname "$0")"
dotnet build src -v q -nologo
PORT=${PORT:-8080}
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:$PORT;
        root $PWD/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$((PORT + 1));
        }
    }
}
CONF
PATH="$PWD/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$((PORT + 1)) &
fastcgi=$!
nginx -c "$run/nginx.conf" &
trap 'kill $fastcgi $! 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit' INT TERM
wait
