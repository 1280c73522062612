#!/usr/bin/env bash
# Starts what AEServerNET needs on this machine, in place of its Windows hosts; safe to run twice.
# - PostgreSQL 15 with the database wms and its user, loaded from stubs/wms.sql (the WMS database)
# - stubs/TdsServer, the SQL Server stand-in, on 127.0.0.1:$WMS_TDS_PORT
# - the aiosmtpd mail sink on 127.0.0.1:2525 (EMAIL_SMTP_PORT in wms.sql), mails in run/mail/new
# - the registry values the service reads, under MONO_REGISTRY_PATH=run/registry
# Everything it writes lies under run/: the temp folder of the trace log, the Data
# folder with its EXPORT, the mails and the stand-ins' logs.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
run=$top/run
port=${WMS_TDS_PORT:-1433}
mkdir -p "$run/temp" "$run/data" "$run/mail/new" "$run/mail/cur" "$run/mail/tmp"

pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start
as_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtAX $*"; }
[ "$(as_postgres "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'wms'\"")" = 1 ] ||
  as_postgres "-c \"CREATE ROLE wms LOGIN PASSWORD 'wms'\""
[ "$(as_postgres "-c \"SELECT 1 FROM pg_database WHERE datname = 'wms'\"")" = 1 ] ||
  as_postgres "-c \"CREATE DATABASE wms OWNER wms\""
PGPASSWORD=wms PGOPTIONS=--client-min-messages=warning psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U wms -d wms -f "$top/stubs/wms.sql"

# Starts a program in the background unless the one started before is still running.
start() {
  local name=$1; shift
  if [ -f "$run/$name.pid" ] && kill -0 "$(cat "$run/$name.pid")" 2>/dev/null; then return; fi
  nohup "$@" >"$run/$name.log" 2>&1 &
  echo $! >"$run/$name.pid"
}
dotnet build -v q -nologo "$top/stubs/TdsServer" -o "$run/tds" >/dev/null
export WMS_TDS_PORT=$port WMS_PG_CONNECTION="Host=127.0.0.1;Username=wms;Password=wms;Database=wms"
start tds dotnet "$run/tds/TdsServer.dll"
start smtp /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$run/mail"
for i in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/$port && exec 3<>/dev/tcp/127.0.0.1/2525) 2>/dev/null && break
  sleep 0.2
done

# Registry: Mono keeps a key as LocalMachine/<path in lower case>/values.xml.
value() { printf '<value name="%s" type="string">%s</value>' "$1" "$2"; }
key() {
  local dir="$run/registry/LocalMachine/$(echo "$1" | tr 'A-Z\\' 'a-z/')"
  mkdir -p "$dir"; shift
  echo "<values>$*</values>" >"$dir/values.xml"
}
key 'SYSTEM\CurrentControlSet\Services\AEServerNET' "$(value Description WMS)"
key 'SOFTWARE\CysaZo Solutions\WMS\Network Connection' \
  "$(value 'Application Database' wms)$(value 'Database UID' wms)$(value Server "127.0.0.1,$port")"
key 'SOFTWARE\CysaZo Solutions\WMS\Application Paths' "$(value Data "$run/data")"
