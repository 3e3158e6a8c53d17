#!/usr/bin/env bash
# Stand-in for the IBM i server: PostgreSQL on 127.0.0.1:5446 (as the postgres user) set up by
# setup.sql, and the front (ISeriesFront, Visual Basic) on 127.0.0.1:446 that passes the PostgreSQL
# protocol on to it. Starting when both run already does nothing. Settings (README): SYNC_ISERIES_DIR,
# SYNC_ISERIES_USER, SYNC_ISERIES_PASSWORD, SYNC_ISERIES_LIBRARY.
set -uo pipefail
HERE=$(cd "$(dirname "$0")" && pwd)
DIR=${SYNC_ISERIES_DIR:-/tmp/syncronizer-iseries}
USR=${SYNC_ISERIES_USER:-rvadmin}
PW=${SYNC_ISERIES_PASSWORD:-secret}
LIB=${SYNC_ISERIES_LIBRARY:-RVILIB}
PGPORT=5446
FRONTPORT=446
PGBIN=/usr/lib/postgresql/15/bin
die() { echo "iseries stand-in: $*" >&2; exit 1; }
alive() { [ -s "$1" ] && kill -0 "$(head -1 "$1")" 2>/dev/null; }

if alive "$DIR/pg/postmaster.pid" && alive "$DIR/front.pid"; then exit 0; fi
bash "$HERE/stop.sh" >/dev/null 2>&1

# Debian packages: PostgreSQL, psqlODBC, unixODBC.
if [ ! -x $PGBIN/postgres ] || ! dpkg -s odbc-postgresql >/dev/null 2>&1 || ! command -v odbcinst >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql-15 odbc-postgresql unixodbc >/dev/null \
    || die "apt-get install failed"
fi

# A fresh database every start. PostgreSQL refuses root: it runs as the postgres user.
rm -rf "$DIR" && mkdir -p "$DIR/pg" && chown -R postgres:postgres "$DIR" && chmod 755 "$DIR" || die "data folder $DIR"
runuser -u postgres -- $PGBIN/initdb -D "$DIR/pg" -U postgres -E UTF8 --no-locale \
  --auth-local=trust --auth-host=scram-sha-256 > "$DIR/initdb.log" 2>&1 || die "initdb (see $DIR/initdb.log)"
runuser -u postgres -- $PGBIN/pg_ctl -D "$DIR/pg" -l "$DIR/postgres.log" -w -o \
  "-c listen_addresses=127.0.0.1 -c port=$PGPORT -c unix_socket_directories=$DIR" start >/dev/null \
  || die "postgres did not start (see $DIR/postgres.log)"
# The product's user and its database (psqlODBC opens the database named like the user); setup.sql
# runs as the administrator, so DOCMD is not the product user's to drop.
PSQL="runuser -u postgres -- psql -h $DIR -p $PGPORT -U postgres -qv ON_ERROR_STOP=1"
$PSQL -d postgres -v usr="$USR" -v pw="$PW" >/dev/null <<'SQL' || die "create role/database"
CREATE ROLE :"usr" LOGIN PASSWORD :'pw';
CREATE DATABASE :"usr" OWNER :"usr";
SQL
$PSQL -d "$USR" -v usr="$USR" -v lib="${LIB,,}" -f "$HERE/setup.sql" >/dev/null || die "setup.sql failed"

# The front: built here and run from the data folder (a later solution build may rewrite its bin folder).
dotnet build "$HERE/ISeriesFront.vbproj" -nologo -v q -o "$DIR/front" >"$DIR/front-build.log" 2>&1 || die "front build (see $DIR/front-build.log)"
chown -R postgres:postgres "$DIR/front"
# Port 446 is below 1024: the front runs as postgres with only the bind capability.
setsid setpriv --reuid=postgres --regid=postgres --init-groups --inh-caps=+net_bind_service --ambient-caps=+net_bind_service \
  mono "$DIR/front/ISeriesFront.exe" 127.0.0.1 $FRONTPORT $PGPORT "$DIR/front.pid" >"$DIR/front.log" 2>&1 < /dev/null &
for _ in $(seq 1 50); do alive "$DIR/front.pid" && exit 0; sleep 0.2; done
die "front did not start (see $DIR/front.log)"
