#!/usr/bin/env bash
# Serves the site (default src/, or $SITE_DIR) on 127.0.0.1:$PORT (default 8080): fastcgi-mono-server4 behind nginx,
# in the foreground; both stop when this script ends. MONO_REGISTRY_PATH, when set, is passed on to the page.
set -eu
site=$(cd "${SITE_DIR:-$(dirname "$0")/src}" && pwd)
port=${PORT:-8080}
fastcgi=${FASTCGI_PORT:-$((port + 1))}
work=$(mktemp -d)
cat > "$work/nginx.conf" <<CONF
daemon off;
pid $work/nginx.pid;
error_log $work/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $work/body;
    fastcgi_temp_path $work/fastcgi;
    server {
        listen 127.0.0.1:$port;
        location / {
            root $site;
            index Default.aspx;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_index Default.aspx;
            fastcgi_pass 127.0.0.1:$fastcgi;
        }
    }
}
CONF
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$work"' EXIT
trap 'exit 0' INT TERM
cd "$site"
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fastcgi &
nginx -c "$work/nginx.conf" &
wait -n
