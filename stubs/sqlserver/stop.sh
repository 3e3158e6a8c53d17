#!/usr/bin/env bash
# Stops the SQL Server stand-in by the PID in its folder.
DIR=${SYNC_SQLSERVER_DIR:-/tmp/syncronizer-sqlserver}
[ -s "$DIR/server.pid" ] || exit 0
pid=$(head -1 "$DIR/server.pid")
kill -TERM "$pid" 2>/dev/null
for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
rm -f "$DIR/server.pid"
