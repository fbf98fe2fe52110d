-- Part of the Oracle stand-in (stubs/): the Oracle objects that the program's SQL names, held by
-- the PostgreSQL server behind stubs/OracleClient. Loaded by stubs/db/start.sh into every database;
-- role cinema searches "$user", public, pg_catalog, so to_date here comes before PostgreSQL's own.
create or replace view public.dual as select cast('X' as varchar(1)) as dummy;

create or replace function public.nvl(anycompatible, anycompatible) returns anycompatible
  language sql immutable as $$ select coalesce($1, $2) $$;

create or replace function public.decode(anyelement, anyelement, anycompatible, anycompatible) returns anycompatible
  language sql immutable as $$ select case when $1 = $2 or ($1 is null and $2 is null) then $3 else $4 end $$;

-- Oracle's DATE keeps the time of day.
create or replace function public.to_date(text, text) returns timestamp(0)
  language sql stable as $$ select cast(pg_catalog.to_timestamp($1, $2) as timestamp(0)) $$;

create or replace function public.empty_blob() returns bytea
  language sql immutable as $$ select cast('' as bytea) $$;

create or replace view public.user_tables as
  select upper(tablename) as table_name from pg_catalog.pg_tables where schemaname = current_user;

create or replace view public.user_indexes as
  select upper(indexname) as index_name, upper(tablename) as table_name from pg_catalog.pg_indexes where schemaname = current_user;

grant select on public.dual, public.user_tables, public.user_indexes to public;
