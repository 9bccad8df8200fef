#!/usr/bin/env bash
# Sourced by start.sh and test.sh: installs what is missing, builds, loads db/ and serves src/ on 127.0.0.1
# (fastcgi-mono-server4 behind nginx, with a vbnc wrapper around Roslyn's vbc.exe for the .aspx markup).
set -euo pipefail
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
RUN=$ROOT/.run
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
URL=http://127.0.0.1:$PORT
export PGHOST=127.0.0.1 PGUSER=dialysis PGPASSWORD=dialysis PGDATABASE=dialysis PGOPTIONS="-c client_min_messages=warning"

setup() {
    local pkgs="mono-complete mono-fastcgi-server4 nginx-light postgresql"
    if ! dpkg -s $pkgs >/dev/null 2>&1; then
        apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $pkgs
    fi
    cd "$ROOT"
    npm install --no-audit --no-fund --silent
    mkdir -p "src/Scripts Infragistics" "src/Windows Services/js" "$RUN/bin" "$RUN/tmp"
    cp node_modules/jquery/jquery.js "src/Scripts Infragistics/jquery-1.4.2.js"
    cp node_modules/jquery-ui-dist/jquery-ui.min.js "src/Scripts Infragistics/jquery-ui.js"
    cp node_modules/jquery-ui-dist/jquery-ui.min.css "src/Scripts Infragistics/jquery-ui.css"
    cp node_modules/timepicker/jquery.timepicker.js node_modules/timepicker/jquery.timepicker.css "src/Windows Services/js/"
    dotnet build src/App.vbproj -nologo -v q
    local vbc
    vbc=$(dotnet msbuild src/App.vbproj -nologo -getProperty:PkgMicrosoft_CodeDom_Providers_DotNetCompilerPlatform)/tools/Roslyn472/vbc.exe
    printf '#!/bin/sh\nexec mono "%s" "$@"\n' "$vbc" > "$RUN/bin/vbnc"
    chmod +x "$RUN/bin/vbnc"

    service postgresql start
    su - postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'dialysis'\"" | grep -q 1 ||
        su - postgres -c "psql -qc \"CREATE ROLE dialysis LOGIN PASSWORD 'dialysis'\""
    su - postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'dialysis'\"" | grep -q 1 ||
        su - postgres -c "psql -qc 'CREATE DATABASE dialysis OWNER dialysis'"
    psql -q -v ON_ERROR_STOP=1 -f db/schema.sql -f db/sample.sql
}

serve() {
    cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/tmp; fastcgi_temp_path $RUN/tmp; proxy_temp_path $RUN/tmp;
    uwsgi_temp_path $RUN/tmp; scgi_temp_path $RUN/tmp;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT/src;
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    PATH=$RUN/bin:$PATH fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 &
    FCGI_PID=$!
    nginx -c "$RUN/nginx.conf" &
    NGINX_PID=$!
    trap stop EXIT
    trap "exit 1" INT TERM
    for _ in $(seq 120); do
        curl -sf --max-time 10 -o /dev/null "$URL/stubs/SignIn.aspx" && return 0
        sleep 1
    done
    echo "the site did not start: see .run/fastcgi.log" >&2
    return 1
}

stop() {
    kill "$NGINX_PID" "$FCGI_PID" 2>/dev/null || true
    wait "$NGINX_PID" "$FCGI_PID" 2>/dev/null || true
}
