#!/bin/bash
# Builds everything and runs all tests under Mono. For the tests it starts what is not running:
# a CUPS daemon with a queue named PDFCreator (nothing is printed to it) and a MariaDB server of
# its own on 127.0.0.1 with the schema of clsDebug. It stops what it started at the end.
set -eu
cd "$(dirname "$0")/.."

export DEBUG_DB_SERVER=127.0.0.1
export DEBUG_DB_PORT=${DEBUG_DB_PORT:-3407}
export DEBUG_DB_USER=debugtest DEBUG_DB_PASSWORT=debugtest DEBUG_DB_NAME=debugtest
DB_DIR=$(mktemp -d)
CUPS_PID= DB_PID=

stoppe() {
  [ -z "$DB_PID" ] || kill "$DB_PID" 2>/dev/null || true
  [ -z "$CUPS_PID" ] || kill "$CUPS_PID" 2>/dev/null || true
  wait 2>/dev/null || true
  rm -rf "$DB_DIR"
}
trap stoppe EXIT

if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  cupsd -f & CUPS_PID=$!
  for i in $(seq 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
fi
lpstat -p PDFCreator >/dev/null 2>&1 || lpadmin -p PDFCreator -E -v ipp://localhost:631/printers/none

mariadb-install-db --no-defaults --datadir="$DB_DIR" --user=root --lower-case-table-names=1 >/dev/null
mariadbd --no-defaults --datadir="$DB_DIR" --socket="$DB_DIR/sock" --port="$DEBUG_DB_PORT" \
  --bind-address=127.0.0.1 --user=root --lower-case-table-names=1 >"$DB_DIR/log" 2>&1 & DB_PID=$!
for i in $(seq 100); do mariadb-admin --socket="$DB_DIR/sock" ping >/dev/null 2>&1 && break; sleep 0.2; done
mariadb --socket="$DB_DIR/sock" -u root <<SQL
CREATE DATABASE $DEBUG_DB_NAME;
CREATE USER '$DEBUG_DB_USER'@'localhost' IDENTIFIED BY '$DEBUG_DB_PASSWORT';
CREATE USER '$DEBUG_DB_USER'@'127.0.0.1' IDENTIFIED BY '$DEBUG_DB_PASSWORT';
GRANT ALL ON $DEBUG_DB_NAME.* TO '$DEBUG_DB_USER'@'localhost', '$DEBUG_DB_USER'@'127.0.0.1';
SQL
mariadb --socket="$DB_DIR/sock" -u root "$DEBUG_DB_NAME" < ClassLibrary_Debug/clsDebug.sql

dotnet build ClassLibrary.sln
# The tests run at 15 o'clock local time, in a zone UTC+x chosen for it, so that a 12-hour
# clock shows.
VERSATZ=$(( (15 - 10#$(date -u +%H) + 24) % 24 ))
[ $VERSATZ -le 14 ] || VERSATZ=$((VERSATZ - 24))
[ $VERSATZ -lt 0 ] && ZONE=Etc/GMT+$((-VERSATZ)) || ZONE=Etc/GMT-$VERSATZ
TZ=$ZONE dotnet test tests --no-build
