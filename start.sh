#!/bin/bash
# Builds the site and starts it with every service it needs; prints the page's address.
#   ./start.sh        build and start     ./start.sh stop   stop all
#   ./start.sh test   build, start, run all tests, stop
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/.run
PY=/usr/bin/python3

# The host and the stand-ins; stop also stops PostgreSQL.
stop_services() {
    [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
    for pid in "$RUN"/*.pids; do [ -f "$pid" ] && kill $(cat "$pid") 2>/dev/null || true; rm -f "$pid"; done
}
stop() { stop_services; service postgresql stop >/dev/null 2>&1 || true; }

if [ "$1" = stop ]; then stop; exit 0; fi

mkdir -p "$RUN/ftp/PatientDocs" src/Documents/Temp src/XML src/Log
dotnet build src/App.vbproj -nologo -v q -clp:ErrorsOnly
ln -sf ../stubs/Login.aspx src/Login.aspx

# PostgreSQL: the database is made from the SQL files when it is new.
service postgresql start >/dev/null
until su postgres -c "pg_isready -q -h 127.0.0.1"; do sleep 1; done
# The tests run against a new database.
[ "$1" = test ] && su postgres -c "psql -q -c 'DROP DATABASE IF EXISTS procreq'"
if [ -z "$(su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'procreq'\"")" ]; then
    su postgres -c "psql -q" <<'SQL'
DO $$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'procreq') THEN CREATE ROLE procreq LOGIN PASSWORD 'procreq'; END IF; END $$;
CREATE DATABASE procreq OWNER procreq;
SQL
    PGPASSWORD=procreq psql -q -h 127.0.0.1 -U procreq -d procreq -v ON_ERROR_STOP=1 -f src/App_Data/schema.sql -f src/App_Data/settings.sql
fi

stop_services
# Stand-ins for the FTP and mail servers (mail is kept in the Maildir .run/mail).
setsid $PY stubs/ftpserver.py "$RUN/ftp" >"$RUN/ftp.log" 2>&1 & echo $! >"$RUN/ftp.pids"
setsid $PY -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$RUN/mail" >"$RUN/smtp.log" 2>&1 & echo $! >"$RUN/smtp.pids"
# The ASP.NET host: the site at /, the e-authorization stand-in at /eauth.
PATH=$ROOT/stubs:$PATH MONO_IOMAP=all setsid fastcgi-mono-server4 --applications=/:"$ROOT/src",/eauth:"$ROOT/stubs/eauth" \
    --socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 & echo $! >"$RUN/fastcgi.pids"
sed "s#@ROOT@#$ROOT#g; s#@RUN@#$RUN#g" nginx.conf >"$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf"

until curl -s -o /dev/null http://127.0.0.1:8080/Login.aspx; do sleep 1; done
curl -s -o /dev/null --max-time 300 http://127.0.0.1:8080/Insurance/ProcedureDetailsViewToSend.aspx || true
echo "Sign in at http://127.0.0.1:8080/Login.aspx?UserCode=U1&hoCode=1, then open"
echo "  http://127.0.0.1:8080/Insurance/ProcedureDetailsViewToSend.aspx?SlNo=<request>&Pt_No=<patient>&Status=N"

if [ "$1" = test ]; then
    trap stop EXIT
    dotnet test tests -nologo
fi
