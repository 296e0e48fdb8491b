#!/usr/bin/env bash
# ./run.sh start: builds the page and the stand-ins and starts the site (nginx in front of
#   mono-fastcgi-server4) with the SQL Server stand-in; prints the site's URL.
# ./run.sh stop: stops them.
# ./run.sh test: starts them, runs the tests against the site, stops them.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/run
SITE_PORT=${SITE_PORT:-8105}
FCGI_PORT=${FCGI_PORT:-9105}
# The stand-in listens where the report connection string of Web.config points.
DB_PORT=$(grep -oP 'HighriseReportConnectionString".*Data Source=127\.0\.0\.1,\K[0-9]+' src/Web.config)
export MONO_IOMAP=all
export SITE_URL="http://127.0.0.1:$SITE_PORT/"

stop() {
    for name in nginx fastcgi sqlserver; do
        if [ -f "$RUN/$name.pid" ]; then
            kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true
            rm -f "$RUN/$name.pid"
        fi
    done
}

wait_port() {
    for _ in $(seq 1 120); do
        if (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; then return 0; fi
        sleep 0.5
    done
    echo "nothing listens on port $1; see $RUN/*.log" >&2
    return 1
}

start() {
    stop
    mkdir -p "$RUN"
    dotnet build src/App.vbproj -nologo -v q
    dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -o "$RUN/sqlserver"
    nohup dotnet "$RUN/sqlserver/SqlServer.dll" "$DB_PORT" "$ROOT/stubs/SqlServer/Procedures.json" > "$RUN/sqlserver.log" 2>&1 &
    echo $! > "$RUN/sqlserver.pid"
    nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT /printlog=True > "$RUN/fastcgi.log" 2>&1 &
    echo $! > "$RUN/fastcgi.pid"
    cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
daemon off;
pid $RUN/nginx.nginxpid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log $RUN/nginx-access.log;
    client_body_temp_path $RUN/body;
    fastcgi_temp_path $RUN/fastcgi_temp;
    proxy_temp_path $RUN/proxy;
    uwsgi_temp_path $RUN/uwsgi;
    scgi_temp_path $RUN/scgi;
    server {
        listen 127.0.0.1:$SITE_PORT;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
    nohup nginx -p "$RUN" -c "$RUN/nginx.conf" > "$RUN/nginx.log" 2>&1 &
    echo $! > "$RUN/nginx.pid"
    wait_port "$DB_PORT"
    wait_port "$FCGI_PORT"
    wait_port "$SITE_PORT"
    echo "Site: ${SITE_URL}SiteViewBrowseReport.aspx"
}

case "${1:-start}" in
    start) start ;;
    stop) stop ;;
    test)
        start
        trap stop EXIT
        status=0
        dotnet test tests/Tests.vbproj -nologo | tee "$RUN/test.log" || status=$?
        summary=$(grep -oP 'Failed:\s*\K[0-9]+, Passed:\s*[0-9]+' "$RUN/test.log" | tail -1)
        echo "${summary##* } passed, ${summary%%,*} failed"
        exit $status ;;
    *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
