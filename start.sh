#!/usr/bin/env bash
# Builds and starts the service on 127.0.0.1: the SQL Server stand-in (stubs/) with the replication
# database and sample data, fastcgi-mono-server4 with the web root src/, and nginx in front of it.
#   bash start.sh        build, start, print the service's address
#   bash start.sh stop   stop what the start started
#   bash start.sh test   build, start, run the tests, stop
set -e
cd "$(dirname "$0")"
root=$(pwd)
run=$root/src/App_Data
port=${HHREPWS_PORT:-8080}

stop() {
    for name in nginx fastcgi sqlserver; do
        [ -f "$run/$name.pid" ] && kill "$(cat "$run/$name.pid")" 2>/dev/null || true
        rm -f "$run/$name.pid"
    done
}

wait_for() {
    for _ in $(seq 1 60); do
        curl -sf -o /dev/null "$1" 2>/dev/null && return 0
        sleep 1
    done
    echo "$1 did not answer" >&2
    return 1
}

case "$1" in
    stop) stop; exit 0 ;;
    test)
        bash "$0"
        set +e
        dotnet test tests/HHRepWS.Tests -nologo
        rc=$?
        stop
        exit $rc ;;
esac

stop
dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/SqlServerStandIn -nologo -v q -o "$root/stubs/SqlServerStandIn/bin/out"
rm -rf "$run"
mkdir -p "$run/temp" "$run/upload" "$run/db"
head -c 250000 /dev/urandom > "$run/testImage.jpg"

db=src/Database
dotnet stubs/SqlServerStandIn/bin/out/SqlServerStandIn.dll 14330 "$run/db" \
    HHReplication=$db/HHReplication.sql HHReplication=$db/SampleData.sql DemoHHReplication=$db/DemoHHReplication.sql \
    HHReplicationTest=$db/HHReplicationTest.sql SolsaVik=$db/SolsaVik.sql > "$run/sqlserver.log" 2>&1 &
echo $! > "$run/sqlserver.pid"
for _ in $(seq 1 60); do
    grep -q listening "$run/sqlserver.log" && break
    kill -0 "$(cat "$run/sqlserver.pid")" 2>/dev/null || { cat "$run/sqlserver.log" >&2; exit 1; }
    sleep 0.5
done

(cd src && MONO_IOMAP=all exec fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1) &
echo $! > "$run/fastcgi.pid"

cat > "$run/nginx.conf" <<CONF
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $root/src;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
wait_for "http://127.0.0.1:$port/HHRepWS.asmx?WSDL"
echo "HHRepWS is running at http://127.0.0.1:$port/HHRepWS.asmx"
