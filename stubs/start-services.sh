#!/bin/bash
# Starts, on this machine, the services the program's links reach: PostgreSQL/PostGIS with the
# kglobal.tblAsset schema (MX OrthoMerge), the Azure storage emulator azurite (Azure links) and
# the ortho-mosaic stand-in stubs/OrthoService. Run from the repository root after a build; each
# one already running is left as it is.
export PGOPTIONS="-c client_min_messages=warning"
pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start || exit 1
su postgres -c "cd / && psql -q -c \"CREATE ROLE kportal LOGIN PASSWORD 'kportal'\"" 2>/dev/null
su postgres -c "cd / && createdb -O kportal kportal" 2>/dev/null
su postgres -c "cd / && psql -q -d kportal -c 'CREATE EXTENSION IF NOT EXISTS postgis'" || exit 1
PGPASSWORD=kportal psql -q -h 127.0.0.1 -U kportal -d kportal -f 002_telveLio/src/sql/tblAsset.sql || exit 1
waitport() { for I in $(seq 1 60); do (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.5; done; echo "nothing listens on $1"; return 1; }
if ! (echo >/dev/tcp/127.0.0.1/10000) 2>/dev/null; then
  [ -x /tmp/azurite-npm/node_modules/.bin/azurite-blob ] || npm install --prefix /tmp/azurite-npm --no-audit --no-fund --silent azurite@3.37.0 || exit 1
  /tmp/azurite-npm/node_modules/.bin/azurite-blob --blobHost 127.0.0.1 --blobPort 10000 --location /tmp/azurite-data --silent >/tmp/azurite.log 2>&1 &
  waitport 10000 || exit 1
fi
if ! (echo >/dev/tcp/127.0.0.1/8765) 2>/dev/null; then
  MONO_IOMAP=all mono stubs/OrthoService/bin/Debug/net48/OrthoService.exe >/tmp/orthoservice.log 2>&1 &
  waitport 8765 || exit 1
fi
