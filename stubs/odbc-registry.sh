#!/usr/bin/env bash
# STAND-IN for Windows' list of ODBC drivers (HKLM\SOFTWARE\ODBC\ODBCINST.INI), which SqlLib reads
# to pick its PostgreSQL and MySQL drivers. Mono's registry keeps HKEY_LOCAL_MACHINE in folders
# under /etc/mono/registry/LocalMachine, one folder a key, key names in lower case. This writes the
# ODBCINST.INI key with one subkey for each driver that unixODBC knows, except psqlODBC's ANSI
# driver: through Mono's System.Data.Odbc it returns no text or bigint column ("Received an
# unsupported type from Postgres"), so the list offers "PostgreSQL Unicode" in its place.
set -euo pipefail
base=${MONO_REGISTRY_LOCALMACHINE:-/etc/mono/registry/LocalMachine}/software/odbc/odbcinst.ini
rm -rf "$base"
mkdir -p "$base"
odbcinst -q -d | sed -e 's/^\[//' -e 's/\]$//' | while IFS= read -r driver; do
  [ -n "$driver" ] && [ "$driver" != "PostgreSQL ANSI" ] && mkdir -p "$base/$driver"
done
ls "$base"
