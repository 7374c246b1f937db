#!/bin/sh
# Starts the whole SSPR site on 127.0.0.1 over HTTPS: MariaDB (scripts/db-start.sh, which loads the database anew),
# the SMTP server (python3-aiosmtpd), the central-service stand-in (scripts/cs-start.sh), the web host (fastcgi-mono-server4 with src/ as the site root) and nginx in front
# of it with a self-signed certificate. Builds src/ first when src/bin/SSPR.dll is missing (or SSPR_BUILD=1).
# Settings (environment):
#   SSPR_HTTPS_PORT  nginx HTTPS port            (default 8443)
#   SSPR_FCGI_PORT   fastcgi-mono-server4 port    (default 9000)
#   SSPR_SMTP_PORT   SMTP server port             (default 2525; the Config rows name 2525)
#   SSPR_RUN_DIR     pid, log, certificate and nginx files (default <repo>/.run)
#   SSPR_DB_*        see scripts/db-start.sh
# Stop it all with scripts/stop.sh.
set -eu

ROOT=$(cd "$(dirname "$0")/.." && pwd)
SITE=$ROOT/src
RUN=${SSPR_RUN_DIR:-$ROOT/.run}
HTTPS_PORT=${SSPR_HTTPS_PORT:-8443}
FCGI_PORT=${SSPR_FCGI_PORT:-9000}
SMTP_PORT=${SSPR_SMTP_PORT:-2525}
mkdir -p "$RUN/nginx" "$SITE/App_Data/Logs"
RUN=$(cd "$RUN" && pwd)

alive() { [ -f "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null; }

if [ ! -f "$SITE/bin/SSPR.dll" ] || [ "${SSPR_BUILD:-0}" = 1 ]; then
    echo "start: building src/SSPR.vbproj"
    DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1 dotnet build "$SITE/SSPR.vbproj" -nologo -v quiet -clp:ErrorsOnly
fi

sh "$ROOT/scripts/db-start.sh"

# The directory stand-in's accounts, fresh like the database: the central-service stand-in changes passwords and locks
# in this copy, and the site reads it (SSPR_DIRECTORY_FILE).
cp "$SITE/App_Data/directory.txt" "$RUN/directory.txt"
export SSPR_DIRECTORY_FILE="$RUN/directory.txt"

if ! alive "$RUN/smtp.pid"; then
    echo "start: SMTP server on 127.0.0.1:$SMTP_PORT (messages in $RUN/smtp.log)"
    setsid /usr/bin/python3 -u -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" </dev/null >>"$RUN/smtp.log" 2>&1 &
    echo $! >"$RUN/smtp.pid"
fi

SSPR_RUN_DIR=$RUN sh "$ROOT/scripts/cs-start.sh"

# The database was loaded anew: a web host still running from before keeps users cached from the old one, so it starts
# again too.
if alive "$RUN/fcgi.pid"; then
    echo "start: stopping the web host started before (pid $(cat "$RUN/fcgi.pid"))"
    kill "$(cat "$RUN/fcgi.pid")"
    while alive "$RUN/fcgi.pid"; do sleep 0.5; done
fi
echo "start: fastcgi-mono-server4 on 127.0.0.1:$FCGI_PORT"
# The working folder is the site root: relative paths in web.config (DirectoryAccountsFile) are taken from it.
# MONO_IOMAP=all lets redirects that spell a page name in another case (LockedoutSessReset.aspx) find the file.
cd "$SITE"
MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:"$FCGI_PORT" \
    /logfile="$RUN/fcgi.log" /loglevels=Standard </dev/null >>"$RUN/fcgi.out" 2>&1 &
echo $! >"$RUN/fcgi.pid"
cd "$ROOT"

if [ ! -f "$RUN/nginx/cert.pem" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=127.0.0.1" \
        -keyout "$RUN/nginx/key.pem" -out "$RUN/nginx/cert.pem" >/dev/null 2>&1
fi

cat >"$RUN/nginx/nginx.conf" <<EOF
worker_processes 1;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 64; }
http {
    include /etc/nginx/mime.types;
    access_log $RUN/nginx/access.log;
    client_body_temp_path $RUN/nginx/body;
    fastcgi_temp_path $RUN/nginx/fastcgi;
    proxy_temp_path $RUN/nginx/proxy;
    uwsgi_temp_path $RUN/nginx/uwsgi;
    scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:$HTTPS_PORT ssl;
        server_name 127.0.0.1;
        ssl_certificate $RUN/nginx/cert.pem;
        ssl_certificate_key $RUN/nginx/key.pem;
        root $SITE;
        # jQuery of the master page (/javascript/jquery/jquery.min.js): Debian's libjs-jquery.
        location /javascript/ {
            alias /usr/share/javascript/;
        }
        # A browser asks for /favicon.ico on its own; there is none, and a not-found page would sign the user out
        # (the master page signs out outside SecuredPages/).
        location = /favicon.ico {
            return 204;
        }
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            # fastcgi_params already sends HTTPS=on over ssl: Request.IsSecureConnection is True.
        }
    }
}
EOF

if alive "$RUN/nginx/nginx.pid"; then
    nginx -p "$RUN/nginx" -c "$RUN/nginx/nginx.conf" -e "$RUN/nginx/error.log" -s reload
else
    echo "start: nginx on 127.0.0.1:$HTTPS_PORT"
    nginx -p "$RUN/nginx" -c "$RUN/nginx/nginx.conf" -e "$RUN/nginx/error.log"
fi

URL="https://127.0.0.1:$HTTPS_PORT/Default.aspx"
echo "start: waiting for $URL"
i=0
# The first request starts the application (settings, log4net) and compiles the pages: a 302 (to LicenseExpired.aspx
# while no licence is configured) or a 200 means it is up.
until curl -ks -o /dev/null -w "%{http_code}" "$URL" | grep -q "^[23]"; do
    i=$((i + 1))
    if [ $i -gt 120 ]; then
        echo "start: the site did not answer within 120 s; see $RUN/fcgi.log, $RUN/fcgi.out" >&2
        exit 1
    fi
    sleep 1
done
echo "start: SSPR is running at $URL"
