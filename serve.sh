#!/usr/bin/env bash
# Builds the site, then serves src/ with fastcgi-mono-server4 behind nginx on 127.0.0.1:SITE_PORT
# (default 8080; FastCGI on FASTCGI_PORT, default 9000) and stops both when it ends.
# With a command as arguments, runs it against the site and ends with it; without, serves until
# interrupted.
set -euo pipefail
cd "$(dirname "$0")"
export SITE_PORT=${SITE_PORT:-8080} FASTCGI_PORT=${FASTCGI_PORT:-9000}
dotnet build src/App.vbproj
run=$(mktemp -d)
chmod 755 "$run"
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    proxy_temp_path $run/proxy;
    fastcgi_temp_path $run/fastcgi;
    uwsgi_temp_path $run/uwsgi;
    scgi_temp_path $run/scgi;
    server {
        listen 127.0.0.1:$SITE_PORT;
        root $PWD/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:$FASTCGI_PORT &
nginx -c "$run/nginx.conf" &
url="http://127.0.0.1:$SITE_PORT/ReportSelector.aspx?ModuleId=1&user=NAME"
for _ in $(seq 120); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
echo "Serving: open $url"
if [ $# -gt 0 ]; then "$@"; else wait; fi
