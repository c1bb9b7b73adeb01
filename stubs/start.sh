#!/usr/bin/env bash
# Starts the stand-in for SQL Server: MariaDB with the database "dokwert" made anew, and stubs/tds.py on port 14330.
set -e
cd "$(dirname "$0")/.."
D=/tmp/dokwert-db
if ! mariadb-admin -S $D.sock ping &>/dev/null; then
  rm -rf $D
  mariadb-install-db --no-defaults --datadir=$D --user=root --auth-root-authentication-method=normal --skip-test-db >/dev/null
  mariadbd --no-defaults --datadir=$D --user=root --socket=$D.sock --skip-networking --skip-log-bin &>$D.log &
  until mariadb-admin -S $D.sock ping &>/dev/null; do sleep 0.2; done
fi
mariadb -S $D.sock -e 'DROP DATABASE IF EXISTS dokwert; CREATE DATABASE dokwert'
mariadb -S $D.sock dokwert <sql/schema.sql
pgrep -f stubs/tds.py >/dev/null || /usr/bin/python3 stubs/tds.py 14330 $D.sock &>$D-tds.log &
until (echo >/dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done
