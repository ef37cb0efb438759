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

-- sys.tables: the names of the database's tables, compared without case.
create schema if not exists sys;
create or replace view sys.tables as select table_name::text collate ci as name from information_schema.tables where table_schema = 'public';
