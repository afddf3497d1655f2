#!/bin/sh
# Starts PostgreSQL, creates role and database ks800 and loads the schema and the sample data.
set -e
cd "$(dirname "$0")/.."
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='ks800'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE ks800 LOGIN PASSWORD 'ks800'\""
su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='ks800'\"" | grep -q 1 ||
  su postgres -c "createdb -O ks800 ks800"
export PGPASSWORD=ks800
export PGOPTIONS=--client-min-messages=warning
for f in db/schema.sql example/sample.sql; do
  psql -h localhost -U ks800 -d ks800 -q -v ON_ERROR_STOP=1 -f "$f"
done
