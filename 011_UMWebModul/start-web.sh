#!/usr/bin/env bash
# Builds the web module and serves it on loopback: fastcgi-mono-server4 (Mono's ASP.NET) behind nginx.
#
#   start-web.sh [start|stop] [--port N] [--fcgi-port N] [--run-dir DIR] [--connection-string CS] [--no-build]
#
#   start      build src/UMWebModul.csproj, then start both servers (default)
#   stop       stop both servers started from the same run folder
#   --port     nginx port on 127.0.0.1 (default 8080, or UMWEB_PORT)
#   --fcgi-port  fastcgi-mono-server4 port on 127.0.0.1 (default 9000, or UMWEB_FCGI_PORT)
#   --run-dir  folder for the nginx config, pid and log files (default $TMPDIR/umwebmodul, or UMWEB_RUN_DIR)
#   --connection-string  serve the module from RUN_DIR/site (links to the web root's files) with this database
#              connection string in its web.config instead of the one in the web root's web.config
#   --no-build start without building
#
# Needs the Debian packages mono-complete, mono-fastcgi-server4 and nginx-light, and the dotnet SDK.
set -e

HERE="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
WEBROOT="$HERE/src/UMWebModul"
PORT="${UMWEB_PORT:-8080}"
FCGI_PORT="${UMWEB_FCGI_PORT:-9000}"
RUN_DIR="${UMWEB_RUN_DIR:-${TMPDIR:-/tmp}/umwebmodul}"
ACTION=start
BUILD=1
CONNECTION_STRING=

while [ $# -gt 0 ]; do
    case "$1" in
        start|stop) ACTION="$1" ;;
        --port) PORT="$2"; shift ;;
        --fcgi-port) FCGI_PORT="$2"; shift ;;
        --run-dir) RUN_DIR="$2"; shift ;;
        --connection-string) CONNECTION_STRING="$2"; shift ;;
        --no-build) BUILD=0 ;;
        *) echo "unknown argument: $1" >&2; exit 2 ;;
    esac
    shift
done

stop_servers() {
    if [ -f "$RUN_DIR/nginx.pid" ]; then
        nginx -p "$RUN_DIR" -e "$RUN_DIR/nginx-error.log" -c "$RUN_DIR/nginx.conf" -s stop 2>/dev/null || true
        rm -f "$RUN_DIR/nginx.pid"
    fi
    if [ -f "$RUN_DIR/fastcgi.pid" ]; then
        FCGI_PID="$(cat "$RUN_DIR/fastcgi.pid")"
        kill "$FCGI_PID" 2>/dev/null || true
        # Wait until it is gone, so a new start finds its port free.
        for i in $(seq 50); do
            kill -0 "$FCGI_PID" 2>/dev/null || break
            sleep 0.2
        done
        rm -f "$RUN_DIR/fastcgi.pid"
    fi
}

if [ "$ACTION" = stop ]; then
    stop_servers
    echo "web module stopped"
    exit 0
fi

if [ "$BUILD" = 1 ]; then
    dotnet build "$HERE/src/UMWebModul.csproj"
fi

mkdir -p "$RUN_DIR"
stop_servers

if [ -n "$CONNECTION_STRING" ]; then
    SITE="$RUN_DIR/site"
    rm -rf "$SITE"
    mkdir -p "$SITE"
    for f in "$WEBROOT"/*; do
        [ "$(basename "$f")" = web.config ] || ln -s "$f" "$SITE/"
    done
    # XML-escape the value, then escape it for sed.
    VALUE="$(printf '%s' "$CONNECTION_STRING" | sed -e 's/&/\&amp;/g; s/</\&lt;/g; s/"/\&quot;/g')"
    VALUE="$(printf '%s' "$VALUE" | sed -e 's/[|\\]/\\&/g; s/&/\\&/g')"
    sed -e "/name=\"UM4_DataConnectionString\"/s|connectionString=\"[^\"]*\"|connectionString=\"$VALUE\"|" \
        "$WEBROOT/web.config" > "$SITE/web.config"
    WEBROOT="$SITE"
fi

MONO_IOMAP=all nohup fastcgi-mono-server4 --applications="/:$WEBROOT" --socket="tcp:127.0.0.1:$FCGI_PORT" \
    --logfile="$RUN_DIR/fastcgi.log" --loglevels=Standard > "$RUN_DIR/fastcgi.out" 2>&1 &
echo $! > "$RUN_DIR/fastcgi.pid"
for i in $(seq 30); do
    (exec 3<>"/dev/tcp/127.0.0.1/$FCGI_PORT") 2>/dev/null && break
    sleep 1
done

cat > "$RUN_DIR/nginx.conf" <<EOF
worker_processes 1;
pid $RUN_DIR/nginx.pid;
error_log $RUN_DIR/nginx-error.log;
events { worker_connections 64; }
http {
    access_log $RUN_DIR/nginx-access.log;
    client_body_temp_path $RUN_DIR/client_body;
    fastcgi_temp_path $RUN_DIR/fastcgi_temp;
    proxy_temp_path $RUN_DIR/proxy_temp;
    server {
        listen 127.0.0.1:$PORT;
        root $WEBROOT;
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            fastcgi_param QUERY_STRING \$query_string;
            fastcgi_param REQUEST_METHOD \$request_method;
            fastcgi_param CONTENT_TYPE \$content_type;
            fastcgi_param CONTENT_LENGTH \$content_length;
            fastcgi_param SCRIPT_NAME \$fastcgi_script_name;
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
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
EOF
nginx -p "$RUN_DIR" -e "$RUN_DIR/nginx-error.log" -c "$RUN_DIR/nginx.conf"

echo "web module: http://127.0.0.1:$PORT/ (logs in $RUN_DIR; stop with: $0 stop --run-dir $RUN_DIR)"
