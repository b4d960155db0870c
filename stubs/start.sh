#!/bin/bash
# Starts the stand-ins for the hosts these machines lack, then runs a command among them:
#   SQL Server  -> stubs/SqlServer (TDS on 127.0.0.1:1433 over SQLite files in $ZF_DBDIR)
#   Windows sign-in (SSPI) -> a Kerberos realm on loopback (stubs/krb5.sh)
#   Microsoft Text Driver (ODBC) -> stubs/TextDriver/libtextdriver.so, registered in $ZF_RUN/odbcinst.ini
# Usage: stubs/start.sh [command args...]   (no command: just leaves the stand-ins running)
# Optional: ZF_LOAD_SOURCE="<file.sql> ..." loads that T-SQL afresh into database ZF_SOURCE_DB (default ZalteFenSource);
#           ZF_DEST_DB=<name> loads ConversionStorage/Schema.sql (then the files in ZF_DEST_SQL, if any) into
#           that database when it does not exist yet.
set -e
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
export ZF_RUN=${ZF_RUN:-/tmp/zaltefen}
export ZF_DBDIR=${ZF_DBDIR:-$ZF_RUN/db}
export MONO_IOMAP=all LANG=en_US.UTF-8 ODBCSYSINI=$ZF_RUN
mkdir -p "$ZF_RUN" "$ZF_DBDIR"
EXE=$ROOT/stubs/SqlServer/bin/Debug/net48/SqlServer.exe

if [ -f "$ROOT/stubs/TextDriver/Makefile" ]; then
  make -s -C "$ROOT/stubs/TextDriver"
fi

# Kerberos realm, principals and ticket; exports KRB5_CONFIG and KRB5CCNAME.
. "$ROOT/stubs/krb5.sh"

# The SQL Server stand-in, unless something already listens on its port (built first when its build
# is missing or older than its sources).
listening() { (echo >/dev/tcp/127.0.0.1/1433) 2>/dev/null; }
if ! listening; then
  if [ ! -f "$EXE" ] || [ -n "$(find "$ROOT/stubs/SqlServer" -maxdepth 1 -newer "$EXE" \( -name '*.vb' -o -name '*.vbproj' \))" ]; then
    dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" >"$ZF_RUN/build-sqlserver.log" 2>&1 ||
      { cat "$ZF_RUN/build-sqlserver.log"; echo "start.sh: building stubs/SqlServer failed" >&2; exit 1; }
  fi
  nohup mono "$EXE" "$ZF_DBDIR" >>"$ZF_RUN/sqlserver.log" 2>&1 &
  echo $! >"$ZF_RUN/sqlserver.pid"
  for _ in $(seq 150); do listening && break; sleep 0.2; done
  listening || { tail "$ZF_RUN/sqlserver.log"; echo "start.sh: SQL Server stand-in did not start" >&2; exit 1; }
fi

# Database files: one per database name, lower-cased (SQL Server names are case-insensitive).
dbfile() { local n=${1,,}; echo "$ZF_DBDIR/${n//[^a-z0-9_.-]/_}.db"; }
load() { mono "$EXE" "$ZF_DBDIR" --load "$1" "$2"; }
if [ -n "$ZF_LOAD_SOURCE" ]; then
  ZF_SOURCE_DB=${ZF_SOURCE_DB:-ZalteFenSource}
  src=$(dbfile "$ZF_SOURCE_DB")
  rm -f "$src" "$src-wal" "$src-shm"
  for f in $ZF_LOAD_SOURCE; do load "$ZF_SOURCE_DB" "$f"; done
fi
if [ -n "$ZF_DEST_DB" ] && [ ! -f "$(dbfile "$ZF_DEST_DB")" ]; then
  load "$ZF_DEST_DB" "$ROOT/ConversionStorage/Schema.sql"
  for f in $ZF_DEST_SQL; do load "$ZF_DEST_DB" "$f"; done
fi

# The text driver under the name that the program's connection string gives.
cat >"$ZF_RUN/odbcinst.ini" <<EOF
[Microsoft Text-Treiber (*.txt; *.csv)]
Description = Stand-in for the Microsoft Text Driver
Driver = $ROOT/stubs/TextDriver/libtextdriver.so
EOF
touch "$ZF_RUN/odbc.ini"

[ $# -eq 0 ] && exit 0
if [ -z "$DISPLAY" ]; then exec xvfb-run -a "$@"; fi
exec "$@"
