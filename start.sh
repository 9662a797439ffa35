#!/bin/bash
# Starts ValvoVex DMZ's web tier on 127.0.0.1: MariaDB (schema from src/App_Data/schema.sql),
# fastcgi-mono-server4 with the web root src/, and nginx in front on port DMZ_PORT (8080).
#   bash start.sh                 build, start everything, leave it running
#   bash start.sh --admin NAME    also create the first administrator account NAME; the password
#                                 comes from DMZ_ADMIN_PASSWORD or is asked for
#   bash start.sh --stop          stop the web host (the database keeps running)
# Settings: DMZ_PORT (web, 8080), DMZ_SSLPORT (HTTPS, DMZ_PORT + 2000), DMZ_DBPORT (MariaDB, 3307),
# DMZ_DB (database name, dmz), DMZ_RESET=1 (load the schema anew), DMZ_NOBUILD=1 (skip the build),
# DMZ_CLIENT_CA (the CA file that client certificates must chain to; by default a CA made in
# .run/tls, whose key there can issue test certificates).
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=${DMZ_PORT:-8080}
DBPORT=${DMZ_DBPORT:-3307}
DB=${DMZ_DB:-dmz}
FCGI=$((PORT + 1000))
SSLPORT=${DMZ_SSLPORT:-$((PORT + 2000))}
RUN=$ROOT/.run
DBDIR=${DMZ_DBDIR:-/var/tmp/dmz-mariadb-$DBPORT}
mkdir -p "$RUN"
export MONO_IOMAP=all
export DMZ_ConnectionString="Server=127.0.0.1;Port=$DBPORT;Database=$DB;Uid=dmz;Pwd=;CharSet=utf8mb4;"
SQL="mariadb --protocol=socket -S $DBDIR/mysqld.sock -uroot"

stop_web() {
  for p in fastcgi nginx; do
    if [ -f "$RUN/$p.pid" ]; then kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; rm -f "$RUN/$p.pid"; fi
  done
  sleep 1
}

if [ "$1" = "--stop" ]; then stop_web; exit 0; fi

# Database: one MariaDB server for every checkout, one database each.
if ! $SQL -e "SELECT 1" >/dev/null 2>&1; then
  if [ ! -d "$DBDIR/mysql" ]; then
    mkdir -p "$DBDIR"
    mariadb-install-db --user=root --datadir="$DBDIR" --lower-case-table-names=1 --auth-root-authentication-method=socket >"$RUN/mariadb-install.log" 2>&1
  fi
  (mariadbd --user=root --datadir="$DBDIR" --socket="$DBDIR/mysqld.sock" --port="$DBPORT" --bind-address=127.0.0.1 \
    --lower-case-table-names=1 --pid-file="$DBDIR/mariadb.pid" --log-error="$DBDIR/error.log" >/dev/null 2>&1 &)
  for i in $(seq 60); do $SQL -e "SELECT 1" >/dev/null 2>&1 && break; sleep 1; done
fi
if [ "$DMZ_RESET" = "1" ] || ! $SQL -e "USE \`$DB\`" >/dev/null 2>&1; then
  $SQL -e "DROP DATABASE IF EXISTS \`$DB\`; CREATE DATABASE \`$DB\` CHARACTER SET utf8mb4;
    CREATE USER IF NOT EXISTS 'dmz'@'127.0.0.1'; CREATE USER IF NOT EXISTS 'dmz'@'localhost';
    GRANT ALL ON \`$DB\`.* TO 'dmz'@'127.0.0.1'; GRANT ALL ON \`$DB\`.* TO 'dmz'@'localhost';"
  $SQL "$DB" < "$ROOT/src/App_Data/schema.sql"
fi

if [ "$1" = "--admin" ]; then
  NAME=$2
  PW=$DMZ_ADMIN_PASSWORD
  if [ -z "$PW" ]; then read -r -s -p "Password for $NAME: " PW; echo; fi
  [ -n "$NAME" ] && [ -n "$PW" ] || { echo "An administrator needs a name and a password." >&2; exit 1; }
  esc() { printf '%s' "$1" | sed -e 's/\\/\\\\/g' -e "s/'/\\\\'/g"; }
  $SQL "$DB" -e "SET @salt = MD5(RAND()); SET @inst = (SELECT ID FROM institutions WHERE DefaultInst=1);
    INSERT INTO users (Username, LoginName, InstID, Permission, RealName, Salt, Password, Status)
    VALUES (CONCAT(@inst, '-', '$(esc "$NAME")'), '$(esc "$NAME")', @inst, 40, '$(esc "$NAME")', @salt, LOWER(SHA2(CONCAT(@salt, '$(esc "$PW")'), 256)), 'active')
    ON DUPLICATE KEY UPDATE Salt=VALUES(Salt), Password=VALUES(Password);"
  echo "Administrator $NAME is ready."
fi

# Build, then the web host.
if [ "$DMZ_NOBUILD" != "1" ]; then
  dotnet build "$ROOT/src/ValvoVexDMZWebApp.vbproj" -nologo -v q >"$RUN/build.log" 2>&1 || { cat "$RUN/build.log"; exit 1; }
fi
stop_web
mkdir -p "$RUN/nginx-temp" "$RUN/tls"
TLS=$RUN/tls
if [ ! -f "$TLS/server.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" -keyout "$TLS/server.key" -out "$TLS/server.pem" 2>/dev/null
fi
if [ ! -f "$TLS/client-ca.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=DMZ Client CA" -keyout "$TLS/client-ca.key" -out "$TLS/client-ca.pem" 2>/dev/null
fi
CLIENTCA=${DMZ_CLIENT_CA:-$TLS/client-ca.pem}
sed -e "s#@RUN@#$RUN#g" -e "s#@ROOT@#$ROOT#g" -e "s#@PORT@#$PORT#g" -e "s#@FCGI@#$FCGI#g" \
  -e "s#@SSLPORT@#$SSLPORT#g" -e "s#@TLS@#$TLS#g" -e "s#@CLIENTCA@#$CLIENTCA#g" "$ROOT/nginx.conf.in" > "$RUN/nginx.conf"
nohup fastcgi-mono-server4 --applications=/:"$ROOT/src" --socket=tcp:127.0.0.1:$FCGI \
  --logfile="$RUN/fastcgi.log" --loglevels=Standard >"$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf" -p "$RUN"
for i in $(seq 60); do
  code=$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/human.aspx" || true)
  [ "$code" != "000" ] && [ "$code" != "502" ] && break
  sleep 1
done
echo "ValvoVex DMZ is at http://127.0.0.1:$PORT/ and https://127.0.0.1:$SSLPORT/"
