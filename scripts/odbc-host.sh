#!/usr/bin/env bash
# The ODBC stand-in for the program's Access databases: unixODBC with Debian's SQLite3 ODBC
# driver (libsqliteodbc) and the SQLite extension stubs/sqlite/jetfuncs.c, which gives SQLite
# the Access functions that the program's SQL calls (CInt, CLng, Val, Format).
#   bash scripts/odbc-host.sh [start|stop|status]
# start (the default) builds the extension into ~/.local/share/appfilesync/libjet.so (a user
# folder, so that the entry stays good when this work tree moves or goes) and writes the data
# source FonlineDB, the name the program registers at start (driver SQLite3, LoadExt= the
# extension), as a user data source: into $ODBCINI if set, else ~/.odbc.ini. Running it again
# rebuilds the extension and rewrites that one entry, keeping the others. stop removes the
# entry; status checks it with isql.
set -euo pipefail
root="$(cd "$(dirname "$0")/.." && pwd)"
dir="${XDG_DATA_HOME:-$HOME/.local/share}/appfilesync"
src="$root/stubs/sqlite/jetfuncs.c"
lib="$dir/libjet.so"
dsn=FonlineDB

# The registered driver name if unixODBC knows it, else the driver library itself.
driver() {
  if odbcinst -q -d -n SQLite3 >/dev/null 2>&1; then echo SQLite3; return; fi
  for f in /usr/lib/*/odbc/libsqlite3odbc.so /usr/lib/odbc/libsqlite3odbc.so; do
    if [ -f "$f" ]; then echo "$f"; return; fi
  done
  echo "odbc-host: SQLite3 ODBC driver not found (apt-get install unixodbc libsqliteodbc)" >&2
  exit 1
}

check() {
  echo "select cint(2.5), format('123456789012','@@/@@/@@ @@:@@:@@')" |
    isql -b -k "DSN=$dsn;Database=:memory:" 2>&1 | grep -q '12/34/56 78:90:12'
}

start() {
  mkdir -p "$dir"
  gcc -shared -fPIC -O2 -o "$lib.$$" "$src" -lm
  mv -f "$lib.$$" "$lib"
  odbcinst -u -s -h -n "$dsn" >/dev/null 2>&1 || true
  printf '[%s]\nDescription=Access databases of AppFileSync (SQLite stand-in)\nDriver=%s\nLoadExt=%s\n' \
    "$dsn" "$(driver)" "$lib" | odbcinst -i -s -h -r >/dev/null
  if ! check; then echo "odbc-host: data source $dsn does not answer" >&2; exit 1; fi
  echo "ODBC data source $dsn ready (LoadExt=$lib)"
}

case "${1:-start}" in
  start) start ;;
  stop) odbcinst -u -s -h -n "$dsn" >/dev/null 2>&1 || true; echo "ODBC data source $dsn removed" ;;
  status) if check; then echo "ODBC data source $dsn ready"; else echo "ODBC data source $dsn not set up"; exit 1; fi ;;
  *) echo "usage: $0 [start|stop|status]" >&2; exit 2 ;;
esac
