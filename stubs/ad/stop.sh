#!/usr/bin/env bash
# Stand-in for the Active Directory domain controller: stops the slapd that start.sh started, by its PID.
RUN=${SYNC_RUN_DIR:-/tmp/syncronizer}/ad
[ -f "$RUN/slapd.pid" ] || exit 0
PID=$(cat "$RUN/slapd.pid")
kill -INT "$PID" 2>/dev/null || true
for _ in $(seq 50); do kill -0 "$PID" 2>/dev/null || break; sleep 0.1; done
rm -f "$RUN/slapd.pid"
