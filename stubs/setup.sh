#!/bin/sh
# Setup of the PostgreSQL server that stands in for SQL Server: starts it, makes the login sa with
# the Pw of src/設定.ini and the sample database DbName of one table. Safe to run twice.
set -e
ini="$(dirname "$0")/../src/設定.ini"
pw=$(sed -n 's/^Pw=//p' "$ini")
db=$(sed -n 's/^DbName=//p' "$ini")
service postgresql start
su postgres -c "psql -q -v ON_ERROR_STOP=1 -v pw='$pw' -v db='$db'" <<'SQL'
DROP DATABASE IF EXISTS :"db";
DROP ROLE IF EXISTS sa;
CREATE ROLE sa SUPERUSER LOGIN PASSWORD :'pw';
CREATE DATABASE :"db" OWNER sa;
\c :"db"
CREATE TABLE 商品 (id int PRIMARY KEY, 名前 text);
INSERT INTO 商品 VALUES (1, 'りんご'), (2, 'みかん'), (3, 'ぶどう');
SQL
