#!/usr/bin/env bash
# Starts MariaDB for CostClass on 127.0.0.1:3307 with lower_case_table_names=1 (the given SQL names
# tables in either case), data in .mariadb/, database costclass (user and password costclass) holding
# src/schema.sql. Installs Debian's mariadb-server when absent; leaves a server already running there as it is.
set -e
cd "$(dirname "$0")"
dir=$PWD/.mariadb
PATH=$PATH:/usr/sbin
if mariadb-admin --protocol=tcp -h127.0.0.1 -P3307 ping >/dev/null 2>&1; then exit 0; fi
command -v mariadbd >/dev/null || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server; }
rm -rf "$dir" && mkdir -p "$dir"
mariadb-install-db --no-defaults --user=root --datadir="$dir/data" >"$dir/log" 2>&1
mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$dir/sock" --pid-file="$dir/pid" \
  --bind-address=127.0.0.1 --port=3307 --lower-case-table-names=1 >>"$dir/log" 2>&1 &
for i in $(seq 60); do mariadb-admin --socket="$dir/sock" ping >/dev/null 2>&1 && break; sleep 1; done
mariadb --socket="$dir/sock" -uroot <<'SQL'
CREATE DATABASE costclass;
CREATE USER costclass@'127.0.0.1' IDENTIFIED BY 'costclass';
GRANT ALL ON costclass.* TO costclass@'127.0.0.1';
SQL
mariadb --socket="$dir/sock" -uroot costclass <src/schema.sql
