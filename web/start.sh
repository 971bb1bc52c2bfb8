#!/bin/bash
# Starts the site on 127.0.0.1:<site port> (default 8080) with a copy of the sample installation:
# nginx-light in front of Debian's fastcgi-mono-server4 serving web/ with the build's output
# (src/bin/Debug/net48) as its bin, and the chat service stand-in on 127.0.0.1:<chat port>
# (default 8801, the copy's XMPP ServiceURL is pointed at it). Build first (dotnet build CylaTia.slnx).
#   web/start.sh [site port] [chat port]
# INSTALL=<folder> puts the copy there (default: a new temporary folder). Stops on Ctrl-C or TERM.
set -euo pipefail
SITE_PORT=${1:-8080}
CHAT_PORT=${2:-8801}
WEB=$(cd "$(dirname "$0")" && pwd)
ROOT=$(dirname "$WEB")
INSTALL=${INSTALL:-$(mktemp -d /tmp/cylatia-site-XXXXXX)}
RUN=$INSTALL/run

mkdir -p "$INSTALL" "$RUN"
[ -d "$INSTALL/registry" ] || cp -r "$ROOT/stubs/sample/." "$INSTALL/"
mkdir -p "$INSTALL/config" "$INSTALL/app"
KEY=$INSTALL/registry/LocalMachine/software/cylatia/cylatia
sed -i "s|>CONFIG<|>$INSTALL/config<|; s|>APP<|>$INSTALL/app<|" "$KEY/values.xml"
sed -i "s|http://127.0.0.1:[0-9]*/http-bind|http://127.0.0.1:$CHAT_PORT/http-bind|" "$KEY/services/xmpp/values.xml"
ln -sfn ../src/bin/Debug/net48 "$WEB/bin"

export MONO_IOMAP=all MONO_REGISTRY_PATH=$INSTALL/registry

cat > "$RUN/nginx.conf" <<CONF
daemon off;
master_process off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_body_temp_path $RUN/body;
    fastcgi_temp_path $RUN/fastcgi;
    proxy_temp_path $RUN/proxy;
    uwsgi_temp_path $RUN/uwsgi;
    scgi_temp_path $RUN/scgi;
    server {
        listen 127.0.0.1:$SITE_PORT;
        root $WEB;
        location / {
            fastcgi_pass unix:$RUN/fastcgi.sock;
            fastcgi_param QUERY_STRING \$query_string;
            fastcgi_param REQUEST_METHOD \$request_method;
            fastcgi_param CONTENT_TYPE \$content_type;
            fastcgi_param CONTENT_LENGTH \$content_length;
            fastcgi_param SCRIPT_NAME \$fastcgi_script_name;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_param REQUEST_URI \$request_uri;
            fastcgi_param DOCUMENT_URI \$document_uri;
            fastcgi_param DOCUMENT_ROOT \$document_root;
            fastcgi_param SERVER_PROTOCOL \$server_protocol;
            fastcgi_param GATEWAY_INTERFACE CGI/1.1;
            fastcgi_param REMOTE_ADDR \$remote_addr;
            fastcgi_param REMOTE_PORT \$remote_port;
            fastcgi_param SERVER_ADDR \$server_addr;
            fastcgi_param SERVER_PORT \$server_port;
            fastcgi_param SERVER_NAME \$server_name;
            fastcgi_param HTTP_HOST \$host:\$server_port;
        }
    }
}
CONF

trap 'kill $(cat "$RUN"/*.pid 2>/dev/null) 2>/dev/null; exit 0' INT TERM EXIT
mono "$ROOT/stubs/ChatService/bin/Debug/net48/ChatService.exe" "$CHAT_PORT" & echo $! > "$RUN/chat.pid"
fastcgi-mono-server4 --applications=/:"$WEB" --socket=unix --filename="$RUN/fastcgi.sock" & echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf" &
echo "Site: http://127.0.0.1:$SITE_PORT/Default.aspx  (installation: $INSTALL)"
wait
