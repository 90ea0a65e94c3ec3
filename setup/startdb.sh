#!/bin/bash
# Starts a PostgreSQL 15 server on 127.0.0.1:5432 in a temporary folder, creates the role and the
# database that BRAVITRO_NET.ini names (user bravitro with its own schema) and loads schema.sql.
# Run as root; the server runs as the user postgres. A second run starts over from an empty server.
set -e
BIN=/usr/lib/postgresql/15/bin
HERE=$(cd "$(dirname "$0")" && pwd)
DIR=${PGDIR:-/tmp/telrirel-pg}
if [ -f "$DIR/data/postmaster.pid" ]; then su postgres -c "$BIN/pg_ctl -D $DIR/data -m fast stop" || true; fi
rm -rf "$DIR"
mkdir -p "$DIR"
chown postgres "$DIR"
su postgres -c "$BIN/initdb -D $DIR/data -E UTF8 --no-locale -A scram-sha-256 --auth-local=trust" > "$DIR/initdb.log"
su postgres -c "$BIN/pg_ctl -D $DIR/data -l $DIR/server.log -w -o \"-c listen_addresses=127.0.0.1 -p 5432 -k $DIR\" start"
su postgres -c "psql -h $DIR -p 5432 -v ON_ERROR_STOP=1 -q" <<SQL
create role bravitro login password 'bravitro';
create database bravitro owner bravitro;
\c bravitro
create schema bravitro authorization bravitro;
SQL
su postgres -c "psql -h $DIR -p 5432 -U bravitro -d bravitro -v ON_ERROR_STOP=1 -q -f -" < "$HERE/schema.sql"
for f in "$@"; do su postgres -c "psql -h $DIR -p 5432 -d bravitro -v ON_ERROR_STOP=1 -q -f -" < "$f"; done
echo "PostgreSQL is up on 127.0.0.1:5432 (data in $DIR)"
