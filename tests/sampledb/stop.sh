#!/bin/bash
# Stops the sample database servers that start.sh started in the folder $1 (default /tmp/sampledb).
D=${1:-/tmp/sampledb}
if [ -f "$D/pg/data/PG_VERSION" ]; then
  su postgres -c "/usr/lib/postgresql/15/bin/pg_ctl -D $D/pg/data -m fast -w stop" >/dev/null 2>&1 || true
fi
if [ -S "$D/mdb/sock" ]; then
  mariadb-admin --no-defaults -uroot --socket="$D/mdb/sock" shutdown >/dev/null 2>&1 || true
fi
exit 0
