#!/bin/bash
# Installs mono-devel and postgresql from Debian where they are missing, starts PostgreSQL on
# this machine with local connections trusted, and creates anew the database "valretec" that
# stands for the SQL Server instance: the schemas of db/schema.sql, the T-SQL functions of
# stubs/tsql.sql and the example rows of db/dados.sql, owned by the code's login Trunca.
set -e
cd "$(dirname "$0")/.."
if ! dpkg -s mono-devel postgresql >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel postgresql
fi
read -r versao cluster _ < <(pg_lsclusters -h | head -n 1)
sed -i -E 's/(peer|md5|scram-sha-256)[[:space:]]*$/trust/' "/etc/postgresql/$versao/$cluster/pg_hba.conf"
if pg_ctlcluster "$versao" "$cluster" status >/dev/null 2>&1; then
    pg_ctlcluster "$versao" "$cluster" reload
else
    pg_ctlcluster "$versao" "$cluster" start
fi
export PGHOST=localhost PGCLIENTENCODING=UTF8 PGOPTIONS="-c client_min_messages=warning"
psql -q -v ON_ERROR_STOP=1 -U postgres <<'SQL'
DROP DATABASE IF EXISTS valretec WITH (FORCE);
DO $$ BEGIN
    IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'Trunca') THEN CREATE ROLE "Trunca" LOGIN; END IF;
END $$;
CREATE DATABASE valretec OWNER "Trunca" ENCODING 'UTF8' LC_COLLATE 'C' LC_CTYPE 'C' TEMPLATE template0;
SQL
psql -q -v ON_ERROR_STOP=1 -U Trunca -d valretec -f db/schema.sql -f stubs/tsql.sql -f db/dados.sql
