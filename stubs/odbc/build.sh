#!/bin/sh
# Builds the Access ODBC driver stand-in beside this script and registers it in odbcinst.ini
# (as root) under the name the add-in's data source gives.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -Wall -o libaccessodbc.so accessodbc.c \
    -DSQLITE_ODBC="\"/usr/lib/$(gcc -print-multiarch)/odbc/libsqlite3odbc.so\"" -ldl -lodbcinst
printf '[Microsoft Access Driver (*.mdb)]\nDescription=Access driver stand-in over SQLite\nDriver=%s\n' \
    "$PWD/libaccessodbc.so" > odbcinst.tmp
odbcinst -u -d -n "Microsoft Access Driver (*.mdb)" >/dev/null 2>&1 || true
odbcinst -i -d -f odbcinst.tmp
rm odbcinst.tmp
