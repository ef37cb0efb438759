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
