#!/bin/bash
# Starts Debian's PostgreSQL as the stand-in for the Kepler point-of-sale server: database
# "kepler", user kepler / kepler on 127.0.0.1:5432, schema k95 from esquema.sql (and the sample
# data of datos.sql, starting over, when called with "con-datos").
set -e
cd "$(dirname "$0")"
service postgresql start >/dev/null
for i in $(seq 1 30); do su postgres -c "pg_isready -q" && break; sleep 1; done
su postgres -c "psql -qtc \"SELECT 1 FROM pg_roles WHERE rolname='kepler'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE kepler LOGIN PASSWORD 'kepler'\""
su postgres -c "psql -qtc \"SELECT 1 FROM pg_database WHERE datname='kepler'\"" | grep -q 1 ||
  su postgres -c "createdb -O kepler kepler"
export PGPASSWORD=kepler
# "con-datos" starts over with the sample data; otherwise the schema is made only when missing.
if [ "${1:-}" = "con-datos" ]; then
  psql -q -h 127.0.0.1 -U kepler -d kepler -f esquema.sql -f datos.sql >/dev/null 2>&1
elif ! psql -qt -h 127.0.0.1 -U kepler -d kepler -c "SELECT 1 FROM pg_namespace WHERE nspname='k95'" | grep -q 1; then
  psql -q -h 127.0.0.1 -U kepler -d kepler -f esquema.sql >/dev/null 2>&1
fi
