#!/bin/sh
# Builds the Access engine stand-in (libaccessodbc.so) and registers it for unixODBC under the
# driver name that QuaroTia uses, in odbcinst.ini beside it (point ODBCSYSINI at this folder).
set -e
cd "$(dirname "$0")"
odbc=/usr/lib/$(gcc -print-multiarch)/odbc
cc -O2 -Wall -shared -fPIC -o libaccessodbc.so accessodbc.c -L$odbc -Wl,-rpath,$odbc -Wl,--no-as-needed -l:libsqlite3odbc.so -ldl
printf '[Microsoft Access Driver (*.mdb)]\nDescription=Stand-in for the Access engine, over SQLite\nDriver=%s\n' \
    "$(pwd)/libaccessodbc.so" > odbcinst.ini
