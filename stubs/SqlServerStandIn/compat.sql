-- The SQL Server stand-in's compat script (not the program's): what the program's T-SQL takes
-- for granted, given to PostgreSQL in schema dbo. The stand-in connects with search_path dbo.
create schema if not exists dbo;
create function dbo.getdate() returns timestamp language sql as 'select localtimestamp';
create function dbo.isnull(anycompatible, anycompatible) returns anycompatible language sql as 'select coalesce($1, $2)';
create function dbo.host_name() returns text language sql as 'select current_setting(''application_name'')';
create operator dbo.+ (leftarg = text, rightarg = text, function = pg_catalog.textcat);
