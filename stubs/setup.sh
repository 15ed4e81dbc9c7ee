#!/usr/bin/env bash
# Sets up the stand-in for the Microsoft Access ODBC driver: installs unixODBC and Debian's
# SQLite ODBC driver, builds accessodbc.c beside this script and registers it with odbcinst
# under the name that st_Load's connection string asks for.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
export DEBIAN_FRONTEND=noninteractive
apt-get update
apt-get install -y unixodbc unixodbc-dev libsqliteodbc sqlite3 gcc
odbc_dir=/usr/lib/$(gcc -print-multiarch)/odbc
gcc -shared -fPIC -o "$here/accessodbc.so" "$here/accessodbc.c" -Wl,--no-as-needed,-rpath,"$odbc_dir" "$odbc_dir/libsqlite3odbc.so" -ldl
name='Microsoft Access Driver (*.mdb)'
odbcinst -u -d -n "$name" >/dev/null 2>&1 || true
printf '[%s]\nDescription=Stand-in for the Access driver, on SQLite\nDriver=%s\n' "$name" "$here/accessodbc.so" |
  odbcinst -i -d -r
