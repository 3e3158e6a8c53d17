#!/usr/bin/env bash
# Stand-in for the Active Directory domain controller: starts Debian's OpenLDAP slapd on 127.0.0.1:389
# with the AD-like schema, root DSE and seed data of this folder. Data, log and PID go to
# ${SYNC_RUN_DIR:-/tmp/syncronizer}/ad. Starting when it already runs does nothing; otherwise the data is
# loaded fresh. Installs slapd and ldap-utils when missing (as root).
set -euo pipefail
STUBS=$(cd "$(dirname "$0")" && pwd)
RUN=${SYNC_RUN_DIR:-/tmp/syncronizer}/ad
if [ -f "$RUN/slapd.pid" ] && kill -0 "$(cat "$RUN/slapd.pid")" 2>/dev/null; then
  echo "AD stand-in already running (PID $(cat "$RUN/slapd.pid"))"; exit 0
fi
if ! command -v slapd >/dev/null 2>&1 && [ ! -x /usr/sbin/slapd ] || ! command -v ldapsearch >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq slapd ldap-utils >/dev/null
fi
rm -rf "$RUN/db" && mkdir -p "$RUN/db"
sed -e "s|@STUBS@|$STUBS|g" -e "s|@RUN@|$RUN|g" "$STUBS/slapd.conf" > "$RUN/slapd.conf"
/usr/sbin/slaptest -Q -u -f "$RUN/slapd.conf"
/usr/sbin/slapadd -q -f "$RUN/slapd.conf" -l "$STUBS/seed.ldif"
setsid /usr/sbin/slapd -h "ldap://127.0.0.1:389/" -f "$RUN/slapd.conf" -d stats > "$RUN/slapd.log" 2>&1 < /dev/null &
for _ in $(seq 50); do
  if [ -f "$RUN/slapd.pid" ] && ldapsearch -x -LLL -H ldap://127.0.0.1:389 -b "" -s base defaultNamingContext >/dev/null 2>&1; then
    echo "AD stand-in started on 127.0.0.1:389 (PID $(cat "$RUN/slapd.pid"))"; exit 0
  fi
  sleep 0.2
done
echo "AD stand-in did not start; see $RUN/slapd.log" >&2; tail -5 "$RUN/slapd.log" >&2; exit 1
