#!/usr/bin/env bash
# Builds and starts the site on 127.0.0.1: the MongoDB stand-in, the SMTP server, fastcgi-mono-server4
# (brought back whenever it stops) and nginx in front of it. Ctrl-C or SIGTERM stops them all.
# SITE: the site's folder (src); HTTP_PORT (8080) and FCGI_PORT (9000); RUN_DIR: logs, pid and the
# received mail (.run). The MongoDB and SMTP ports are the ones in SITE/Web.config.
set -eu
here=$(cd "$(dirname "$0")/.." && pwd)
SITE=$(cd "${SITE:-$here/src}" && pwd)
HTTP_PORT=${HTTP_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
RUN_DIR=${RUN_DIR:-$here/.run}
mkdir -p "$RUN_DIR/ngx" "$RUN_DIR/tz" "$RUN_DIR/mail/"{new,cur,tmp}
trap 'trap - TERM; kill 0' INT TERM EXIT

dotnet build "$here/src/App.vbproj" -nologo -v q
dotnet build "$here/stubs/MongoStandIn/MongoStandIn.vbproj" -nologo -v q
[ "$SITE" = "$here/src" ] || cp -r "$here/src/bin/." "$SITE/bin/"

# The code's paths use backslashes, and DataHora asks for a Windows time zone name.
ln -sfn /usr/share/zoneinfo/America/Sao_Paulo "$RUN_DIR/tz/E. South America Standard Time"
export MONO_IOMAP=all TZDIR="$RUN_DIR/tz"

mongo_port=$(sed -n 's|.*mongodb://127.0.0.1:\([0-9]*\).*|\1|p' "$SITE/Web.config")
smtp_port=$(sed -n 's|.*<network [^>]*port="\([0-9]*\)".*|\1|p' "$SITE/Web.config")
mono "$here/stubs/MongoStandIn/bin/MongoStandIn.exe" "$mongo_port" "$SITE/App_Data/norrozo.json" >"$RUN_DIR/mongo.log" 2>&1 &
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$smtp_port" -c aiosmtpd.handlers.Mailbox "$RUN_DIR/mail" >"$RUN_DIR/smtp.log" 2>&1 &
while true; do
  fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:"$FCGI_PORT" </dev/null >>"$RUN_DIR/fastcgi.log" 2>&1 || true
  sleep 1
done &
sed -e "s|@RUN@|$RUN_DIR|g" -e "s|@SITE@|$SITE|g" -e "s|@HTTP_PORT@|$HTTP_PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" \
  "$here/scripts/nginx.conf" >"$RUN_DIR/nginx.conf"
nginx -c "$RUN_DIR/nginx.conf" -e "$RUN_DIR/ngx/error.log" &

for i in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$HTTP_PORT/blog/svcBlog.svc/Textos" && break
  sleep 1
done
echo "Site at http://127.0.0.1:$HTTP_PORT/ (mail received in $RUN_DIR/mail)"
wait
