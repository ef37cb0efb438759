-- Stand-in for SQL Server: the T-SQL built-ins that the callers use, as PostgreSQL functions and operators.

create or replace function getdate() returns timestamp language sql as $$ select localtimestamp $$;

create or replace function isnull(anyelement, anyelement) returns anyelement language sql as $$ select coalesce($1, $2) $$;

-- len() ignores trailing blanks, as in SQL Server
create or replace function len(text) returns integer language sql as $$ select length(rtrim($1)) $$;

create or replace function datalength(text) returns integer language sql as $$ select octet_length($1) $$;

create or replace function scope_identity() returns bigint language sql as $$ select lastval() $$;

create or replace function newid() returns uuid language sql as $$ select gen_random_uuid() $$;

-- string concatenation with +
create or replace function sqlserver_concat(text, text) returns text language sql as $$ select $1 || $2 $$;
create operator + (leftarg = text, rightarg = text, function = sqlserver_concat);

-- SQL Server's default collation compares text without case: the configuration's names use it.
create collation if not exists ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);

-- text = integer (and <>) compare as text, as SQL Server's implicit conversion does for a code like '-1'
create or replace function sqlserver_texteqint(text, integer) returns boolean language sql as $$ select $1 = $2::text $$;
create or replace function sqlserver_textneint(text, integer) returns boolean language sql as $$ select $1 <> $2::text $$;
drop operator if exists = (text, integer);
drop operator if exists <> (text, integer);
create operator = (leftarg = text, rightarg = integer, function = sqlserver_texteqint, negator = <>);
create operator <> (leftarg = text, rightarg = integer, function = sqlserver_textneint, negator = =);

-- dbo. is left out of the callers' names, so the functions of the dbo schema are found on the search path.
create schema if not exists dbo;
do $$ begin execute format('alter database %I set search_path = public, dbo', current_database()); end $$;

create or replace function stuff(text, integer, integer, text) returns text language sql as $$ select overlay($1 placing $4 from $2 for $3) $$;

-- SQL Server's catalog as its callers read it: sys.tables (the names of the database's tables, compared and matched by
-- LIKE without case: citext, as a nondeterministic collation takes no LIKE), their schemas and indexes, the databases and
-- DB_NAME(); a database's level is SQL Server 2016's (130), whose T-SQL the stand-in adapts.
create extension if not exists citext;
create schema if not exists sys;
create or replace view sys.tables as select table_name::citext as name, format('%I.%I', table_schema, table_name)::regclass::oid::int as object_id,
    table_schema::text::regnamespace::oid::int as schema_id from information_schema.tables where table_schema = 'public';
create or replace view sys.schemas as select nspname::text collate ci as name, oid::int as schema_id from pg_namespace;
create or replace view sys.indexes as select indrelid::int as object_id, indisprimary::int as is_primary_key from pg_index;
create or replace view sys.databases as select datname::text collate ci as name, 130 as compatibility_level from pg_database;
create or replace function db_name() returns text language sql as $$ select current_database()::text $$;
