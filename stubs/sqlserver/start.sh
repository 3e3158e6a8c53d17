#!/usr/bin/env bash
# Starts the SQL Server stand-in (SqlServerStandIn, Visual Basic, Server.vb) on 127.0.0.1:$SYNC_SQLSERVER_PORT
# (1433) with the logins in $SYNC_SQLSERVER_LOGINS (stubs/sqlserver/logins.txt); it lists the databases of
# $SYNCRONIZER_DATA_DIR. Built and run from $SYNC_SQLSERVER_DIR (/tmp/syncronizer-sqlserver). Starting when
# it runs already with these settings does nothing.
set -uo pipefail
HERE=$(cd "$(dirname "$0")" && pwd)
DIR=${SYNC_SQLSERVER_DIR:-/tmp/syncronizer-sqlserver}
PORT=${SYNC_SQLSERVER_PORT:-1433}
LOGINS=${SYNC_SQLSERVER_LOGINS:-$HERE/logins.txt}
die() { echo "sqlserver stand-in: $*" >&2; exit 1; }
alive() { [ -s "$1" ] && kill -0 "$(head -1 "$1")" 2>/dev/null; }

# Running already with the same settings: nothing to do; with others: restarted.
SETTINGS="$PORT $LOGINS ${SYNCRONIZER_DATA_DIR:-}"
if alive "$DIR/server.pid" && [ "$(cat "$DIR/settings" 2>/dev/null)" = "$SETTINGS" ]; then exit 0; fi
bash "$HERE/stop.sh"
mkdir -p "$DIR" && echo "$SETTINGS" > "$DIR/settings" || die "folder $DIR"
# Built into its own folder (a later solution build may rewrite the project's bin folder).
dotnet build "$HERE/SqlServerStandIn.vbproj" -nologo -v q -o "$DIR/bin" >"$DIR/build.log" 2>&1 || die "build (see $DIR/build.log)"
setsid mono "$DIR/bin/SqlServerStandIn.exe" "$PORT" "$LOGINS" "$DIR/server.pid" >"$DIR/server.log" 2>&1 < /dev/null &
for _ in $(seq 1 50); do alive "$DIR/server.pid" && exit 0; sleep 0.2; done
die "did not start (see $DIR/server.log)"
