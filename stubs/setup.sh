#!/bin/bash
# Sets up the stand-ins on this machine: a local PostgreSQL server (the stand-in for the
# Pervasive.SQL engine) with the database TORVILIO and its schema, the registry values that the
# API reads to find it (in Mono's registry), and the PFX data folder with the files the API locks.
# Running it again does no harm.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
pgdata=/var/lib/torvilio/pgdata
datapath=/var/lib/torvilio/data

mkdir -p "$pgdata" "$datapath"
chown postgres "$pgdata"
chmod 700 "$pgdata"
if [ ! -f "$pgdata/PG_VERSION" ]; then
  runuser -u postgres -- "$pgbin/initdb" -D "$pgdata" -U postgres --auth=trust >/dev/null
fi
if ! runuser -u postgres -- "$pgbin/pg_ctl" -D "$pgdata" status >/dev/null; then
  runuser -u postgres -- "$pgbin/pg_ctl" -D "$pgdata" -l "$pgdata/server.log" -w \
    -o "-c listen_addresses=localhost -k /tmp" start >/dev/null
fi
if [ -z "$(psql -h localhost -U postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'TORVILIO'")" ]; then
  createdb -h localhost -U postgres TORVILIO
  psql -h localhost -U postgres -d TORVILIO -q -v ON_ERROR_STOP=1 -f "$here/../src/TORVILIO.sql"
fi

csharp -e 'Microsoft.Win32.Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Meldezo\TORVILIO", "DBName", "TORVILIO");
Microsoft.Win32.Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Meldezo\TORVILIO", "DBHost", "localhost");'

for f in TOHEADER TOAUDIT SYSTRACK GNCST SYSPARAM 'GNDL#'; do
  touch "$datapath/$f"
done
echo "setup: PostgreSQL on localhost:5432, database TORVILIO; PFX data in $datapath"
