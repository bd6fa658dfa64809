#!/usr/bin/env bash
# `bash run.sh` installs what is missing, starts PostgreSQL, loads the sample database when it is absent,
# builds and serves the site; `bash run.sh test` does the same, loads the sample afresh, runs the tests
# and stops what it started; `bash run.sh stop` stops the site.
set -e
cd "$(dirname "$0")"
SITE=$PWD/src RUN=/tmp/pageredirect-site
PORT=$(sed -n 's/.*key="SitePort" value="\([0-9]*\)".*/\1/p' src/Web.config)
stop() { kill $(cat $RUN/*.pid 2>/dev/null) 2>/dev/null || true; rm -rf $RUN; }
stop
[ "$1" = stop ] && exit 0

which mono fastcgi-mono-server4 nginx > /dev/null ||
    { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx-light; }
# pg_ctl's status trusts a stale pid file that names a live process; pg_isready asks the server itself.
pg_isready -q || pg_ctlcluster 15 main start || true
for i in $(seq 30); do pg_isready -q && break; sleep 1; done
if ! runuser -u postgres -- psql -tAc "select 1 from pg_roles where rolname='pageredirect'" | grep -q 1; then
    runuser -u postgres -- psql -q -c "create role pageredirect login password 'pageredirect'" -c "create database pageredirect owner pageredirect"
    LOAD=1
fi
if [ -n "$LOAD" ] || [ "$1" = test ]; then
    PGPASSWORD=pageredirect PGOPTIONS=--client-min-messages=warning psql -q -h 127.0.0.1 -U pageredirect -d pageredirect -v ON_ERROR_STOP=1 < src/App_Data/Schema.sql
fi
dotnet build src/App.vbproj -nologo -v q

mkdir -p $RUN
cat > $RUN/nginx.conf <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$PORT;
        location / {
            root $SITE;
            fastcgi_pass 127.0.0.1:$((PORT + 1));
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nohup fastcgi-mono-server4 /applications=/:$SITE /socket=tcp:127.0.0.1:$((PORT + 1)) > $RUN/fastcgi.log 2>&1 &
echo $! > $RUN/fastcgi.pid
nginx -p $RUN -c $RUN/nginx.conf
URL=http://127.0.0.1:$PORT/Common/PageRedirect.aspx
for i in $(seq 60); do curl -sf -o /dev/null $URL && break; sleep 1; done
echo "PageRedirect.aspx is served at $URL"

if [ "$1" = test ]; then
    trap stop EXIT
    dotnet test tests
fi
