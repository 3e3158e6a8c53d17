#!/usr/bin/env bash
# Stops the IBM i stand-in (front and PostgreSQL) by the PIDs in its data folder.
DIR=${SYNC_ISERIES_DIR:-/tmp/syncronizer-iseries}
stop() {   # $1 = pid file, $2 = signal
  [ -s "$1" ] || return 0
  local pid; pid=$(head -1 "$1")
  kill -"$2" "$pid" 2>/dev/null || return 0
  for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
}
stop "$DIR/front.pid" TERM
rm -f "$DIR/front.pid"
stop "$DIR/pg/postmaster.pid" INT
exit 0
