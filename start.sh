#!/usr/bin/env bash
# Builds the site, installs jQuery from npm and serves it on http://127.0.0.1:$PORT (default 8080):
# nginx in front serves jQuery and hands every other request to Mono's FastCGI server over a unix
# socket. Ending this script ends both.
set -euo pipefail
cd "$(dirname "$0")"
port=${PORT:-8080}
dotnet build src
npm ci --no-audit --no-fund
mkdir -p .run
rm -f .run/mono.sock
cat > .run/nginx.conf <<CONF
daemon off;
user $(id -un);
pid .run/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root src;
        location = /App_JScript/jquery-1.9.1.min.js {
            types { application/javascript js; }
            alias node_modules/jquery/jquery.min.js;
        }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass unix:$PWD/.run/mono.sock;
        }
    }
}
CONF
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
trap 'exit 143' INT TERM
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=unix:"$PWD/.run/mono.sock" &
pids+=($!)
nginx -p "$PWD" -c .run/nginx.conf &
pids+=($!)
wait -n
