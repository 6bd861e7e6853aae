#!/usr/bin/env bash
# Builds the site and serves it at http://127.0.0.1:$PORT/ (PORT defaults to 8080): Mono's FastCGI server
# runs the ASP.NET site in src/, and nginx passes it every request. Ctrl-C or SIGTERM stops both.
set -e
root=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
[ -d "$root/src/node_modules" ] || npm ci --prefix "$root/src"
dotnet build "$root/src/OM.vbproj" -nologo -v q
run=$(mktemp -d)
cat > "$run/nginx.conf" <<EOF
daemon off;
user $(id -un);
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    server {
        listen 127.0.0.1:$port;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass unix:$run/fastcgi.sock;
        }
    }
}
EOF
fastcgi-mono-server4 /applications=/:"$root/src" /socket=unix:"$run/fastcgi.sock" &
fastcgi=$!
nginx -c "$run/nginx.conf" -e "$run/error.log" &
web=$!
trap 'kill $fastcgi $web 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' TERM INT
wait -n
