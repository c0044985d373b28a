#!/usr/bin/env bash
# Stand-in for SQL Server (not the real product): (re)creates the ERP's databases in PostgreSQL 15 - configuration
# cdn_knf_www (cdn_knf_www.sql + the service's src/App_Data/JK_Cron.sql) and company cdn_demo (cdn_demo.sql), owned by
# role milatia (password milatia). Run as root; drops what was there.
set -euo pipefail
DB=$(cd "$(dirname "$0")" && pwd)
SRC=$DB/../../../src
pg_ctlcluster 15 main status > /dev/null || pg_ctlcluster 15 main start
psql_() { su postgres -c "psql -X -q -v ON_ERROR_STOP=1 $*"; }

psql_ <<'SQL'
SET client_min_messages = warning;
SELECT 'CREATE ROLE milatia LOGIN CREATEDB PASSWORD ''milatia''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'milatia')
\gexec
DROP DATABASE IF EXISTS cdn_knf_www WITH (FORCE);
DROP DATABASE IF EXISTS cdn_demo WITH (FORCE);
CREATE DATABASE cdn_knf_www OWNER milatia;
CREATE DATABASE cdn_demo OWNER milatia;
ALTER DATABASE cdn_knf_www SET search_path = dbo, public;
ALTER DATABASE cdn_demo SET search_path = dbo, public;
SQL

load() { { echo 'CREATE EXTENSION citext; SET ROLE milatia;'; cat "${@:2}"; } | psql_ -d "$1"; }
load cdn_knf_www "$DB/cdn_knf_www.sql" "$SRC/App_Data/JK_Cron.sql"
load cdn_demo "$DB/cdn_demo.sql"
