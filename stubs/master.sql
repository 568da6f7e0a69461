-- Part of the SQL Server stand-in: run in PostgreSQL's database "master", so that the program's
-- query of master.sys.databases, DB_NAME and DATABASEPROPERTYEX is answered from PostgreSQL's own
-- catalog. PostgreSQL's templates and its maintenance database "postgres" are its system
-- databases and are not listed; a database that takes no connections is OFFLINE.
CREATE SCHEMA IF NOT EXISTS sys;

CREATE OR REPLACE VIEW sys.databases AS
  SELECT datname::text AS name, oid::integer AS database_id
  FROM pg_catalog.pg_database
  WHERE NOT datistemplate AND datname <> 'postgres';

CREATE OR REPLACE FUNCTION public.db_name(database_id integer) RETURNS text
  LANGUAGE sql STABLE AS $$ SELECT datname::text FROM pg_catalog.pg_database WHERE oid = database_id $$;

CREATE OR REPLACE FUNCTION public.databasepropertyex(database text, property text) RETURNS text
  LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN datallowconn THEN 'ONLINE' ELSE 'OFFLINE' END
    FROM pg_catalog.pg_database WHERE datname = database AND lower(property) = 'status' $$;

GRANT USAGE ON SCHEMA sys TO PUBLIC;
GRANT SELECT ON sys.databases TO PUBLIC;
