' Stand-in for SQL Server (the real product can't be had here): PostgreSQL functions, operators and casts that give T-SQL's conversions.

Partial Public Class Engine
    ''' <summary>
    ''' Four behaviours differ from SQL Server. DATEPART weekday always counts Sunday as 1, whereas
    ''' SQL Server follows SET DATEFIRST. The style argument of tsql.varchar is ignored for numbers,
    ''' text and booleans, whereas SQL Server's CONVERT applies money and float styles. A number
    ''' longer than the given length is cut short, whereas SQL Server gives an asterisk or an
    ''' overflow error. Every procedure gets id 0 from tsql.object_id, whereas SQL Server gives each
    ''' object its own id.
    ''' </summary>
    Friend Const Prelude As String = "
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA IF NOT EXISTS tsql;
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE TABLE IF NOT EXISTS tsql.procs (name citext PRIMARY KEY, body text NOT NULL);
CREATE TABLE IF NOT EXISTS tsql.names (lname text PRIMARY KEY, orig text NOT NULL, kind text NOT NULL);

CREATE OR REPLACE FUNCTION tsql.getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT statement_timestamp()::timestamp(3) $$;

CREATE OR REPLACE FUNCTION tsql.dt(s text) RETURNS timestamp LANGUAGE plpgsql STABLE AS $$
DECLARE t text;
BEGIN
  IF s IS NULL THEN RETURN NULL; END IF;
  t := btrim(translate(s, chr(8239) || chr(160), '  '));
  IF t = '' THEN RETURN timestamp '1900-01-01'; END IF;
  IF t ~ '^[0-9]{1,2}:[0-9]{1,2}' THEN RETURN timestamp_in(('1900-01-01 ' || t)::cstring, 0, -1); END IF;
  RETURN timestamp_in(t::cstring, 0, -1);
END $$;
CREATE OR REPLACE FUNCTION tsql.isdate(s text) RETURNS integer LANGUAGE plpgsql STABLE AS $$
BEGIN
  IF s IS NULL OR btrim(s) = '' THEN RETURN 0; END IF;
  PERFORM tsql.dt(s);
  RETURN 1;
EXCEPTION WHEN others THEN
  RETURN 0;
END $$;
CREATE OR REPLACE FUNCTION tsql.dt(d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT d $$;
CREATE OR REPLACE FUNCTION tsql.dt(d date) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT d::timestamp $$;

CREATE OR REPLACE FUNCTION tsql.money(s text) RETURNS numeric LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE t text; neg boolean := false;
BEGIN
  IF s IS NULL THEN RETURN NULL; END IF;
  t := regexp_replace(s, '[[:space:]$,¤]', '', 'g');
  IF t ~ '^\(.*\)$' THEN neg := true; t := substr(t, 2, length(t) - 2); END IF;
  IF t = '' THEN RETURN 0; END IF;
  RETURN CASE WHEN neg THEN -(t::numeric) ELSE t::numeric END;
END $$;
CREATE OR REPLACE FUNCTION tsql.money(v numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT v $$;
CREATE OR REPLACE FUNCTION tsql.money(v double precision) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT v::numeric $$;
CREATE OR REPLACE FUNCTION tsql.money(v integer) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT v::numeric $$;
CREATE OR REPLACE FUNCTION tsql.money(v bigint) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT v::numeric $$;

CREATE OR REPLACE FUNCTION tsql.int(s text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN btrim(s) = '' THEN 0 ELSE btrim(s)::integer END $$;
CREATE OR REPLACE FUNCTION tsql.int(v integer) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT v $$;
CREATE OR REPLACE FUNCTION tsql.bit(s text) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT btrim(s)::boolean $$;
CREATE OR REPLACE FUNCTION tsql.bit(v boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT v $$;
CREATE OR REPLACE FUNCTION tsql.bit(v integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT v <> 0 $$;
CREATE OR REPLACE FUNCTION tsql.bit(v numeric) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT v <> 0 $$;

CREATE OR REPLACE FUNCTION tsql.str(s text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT s $$;
CREATE OR REPLACE FUNCTION tsql.str(d timestamp) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char(d, 'Mon ') || lpad(extract(day FROM d)::text, 2) || to_char(d, ' YYYY ') || lpad(to_char(d, 'FMHH12'), 2) || to_char(d, ':MIAM') $$;
CREATE OR REPLACE FUNCTION tsql.str(d date) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT to_char(d, 'YYYY-MM-DD') $$;
CREATE OR REPLACE FUNCTION tsql.str(v numeric) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT v::text $$;
CREATE OR REPLACE FUNCTION tsql.str(v integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT v::text $$;
CREATE OR REPLACE FUNCTION tsql.str(v bigint) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT v::text $$;
CREATE OR REPLACE FUNCTION tsql.str(v double precision) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT v::text $$;
CREATE OR REPLACE FUNCTION tsql.str(v boolean) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN v THEN '1' ELSE '0' END $$;

CREATE OR REPLACE FUNCTION tsql.cut(s text, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN len < 0 THEN s ELSE left(s, len) END $$;
CREATE OR REPLACE FUNCTION tsql.varchar(d timestamp, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT tsql.cut(CASE style
    WHEN 1 THEN to_char(d, 'MM/DD/YY') WHEN 101 THEN to_char(d, 'MM/DD/YYYY')
    WHEN 3 THEN to_char(d, 'DD/MM/YY') WHEN 103 THEN to_char(d, 'DD/MM/YYYY')
    WHEN 10 THEN to_char(d, 'MM-DD-YY') WHEN 110 THEN to_char(d, 'MM-DD-YYYY')
    WHEN 11 THEN to_char(d, 'YY/MM/DD') WHEN 111 THEN to_char(d, 'YYYY/MM/DD')
    WHEN 12 THEN to_char(d, 'YYMMDD') WHEN 112 THEN to_char(d, 'YYYYMMDD')
    WHEN 8 THEN to_char(d, 'HH24:MI:SS') WHEN 108 THEN to_char(d, 'HH24:MI:SS')
    WHEN 20 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS') WHEN 120 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS')
    WHEN 21 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS.MS') WHEN 121 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS.MS')
    WHEN 23 THEN to_char(d, 'YYYY-MM-DD') WHEN 126 THEN to_char(d, 'YYYY-MM-DD""T""HH24:MI:SS.MS')
    ELSE tsql.str(d) END, len) $$;
CREATE OR REPLACE FUNCTION tsql.varchar(d date, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN style IN (0, 100) THEN tsql.cut(tsql.str(d), len) ELSE tsql.varchar(d::timestamp, style, len) END $$;
CREATE OR REPLACE FUNCTION tsql.varchar(s text, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.cut(s, len) $$;
CREATE OR REPLACE FUNCTION tsql.varchar(v numeric, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.cut(v::text, len) $$;
CREATE OR REPLACE FUNCTION tsql.varchar(v integer, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.cut(v::text, len) $$;
CREATE OR REPLACE FUNCTION tsql.varchar(v bigint, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.cut(v::text, len) $$;
CREATE OR REPLACE FUNCTION tsql.varchar(v double precision, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.cut(v::text, len) $$;
CREATE OR REPLACE FUNCTION tsql.varchar(v boolean, style integer, len integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.cut(tsql.str(v), len) $$;

CREATE OR REPLACE FUNCTION tsql.part(p text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(p) WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter'
    WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month' WHEN 'dy' THEN 'dayofyear' WHEN 'y' THEN 'dayofyear'
    WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week'
    WHEN 'dw' THEN 'weekday' WHEN 'w' THEN 'weekday' WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute'
    WHEN 'ss' THEN 'second' WHEN 's' THEN 'second' WHEN 'ms' THEN 'millisecond' ELSE lower(p) END $$;

CREATE OR REPLACE FUNCTION tsql.dateadd(p text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.part(p)
    WHEN 'year' THEN d + make_interval(years => n) WHEN 'quarter' THEN d + make_interval(months => 3 * n)
    WHEN 'month' THEN d + make_interval(months => n) WHEN 'week' THEN d + make_interval(weeks => n)
    WHEN 'hour' THEN d + make_interval(hours => n) WHEN 'minute' THEN d + make_interval(mins => n)
    WHEN 'second' THEN d + make_interval(secs => n) WHEN 'millisecond' THEN d + n * interval '1 millisecond'
    ELSE d + make_interval(days => n) END $$;
CREATE OR REPLACE FUNCTION tsql.dateadd(p text, n integer, d text) RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT tsql.dateadd(p, n, tsql.dt(d)) $$;
CREATE OR REPLACE FUNCTION tsql.dateadd(p text, n integer, d date) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.dateadd(p, n, d::timestamp) $$;

CREATE OR REPLACE FUNCTION tsql.datepart(p text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.part(p)
    WHEN 'weekday' THEN extract(dow FROM d)::int + 1
    WHEN 'week' THEN (extract(doy FROM d)::int + extract(dow FROM date_trunc('year', d))::int - 1) / 7 + 1
    WHEN 'dayofyear' THEN extract(doy FROM d)::int
    WHEN 'millisecond' THEN (extract(milliseconds FROM d)::int % 1000)
    WHEN 'second' THEN floor(extract(second FROM d))::int
    ELSE date_part(tsql.part(p), d)::int END $$;
CREATE OR REPLACE FUNCTION tsql.datepart(p text, d text) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datepart(p, tsql.dt(d)) $$;
CREATE OR REPLACE FUNCTION tsql.datepart(p text, d date) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT tsql.datepart(p, d::timestamp) $$;

CREATE OR REPLACE FUNCTION tsql.datediff(p text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE tsql.part(p)
    WHEN 'year' THEN extract(year FROM b)::int - extract(year FROM a)::int
    WHEN 'quarter' THEN (extract(year FROM b)::int * 4 + (extract(month FROM b)::int - 1) / 3) - (extract(year FROM a)::int * 4 + (extract(month FROM a)::int - 1) / 3)
    WHEN 'month' THEN (extract(year FROM b)::int * 12 + extract(month FROM b)::int) - (extract(year FROM a)::int * 12 + extract(month FROM a)::int)
    WHEN 'week' THEN ((b::date - extract(dow FROM b)::int) - (a::date - extract(dow FROM a)::int)) / 7
    WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
    WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
    WHEN 'second' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::int
    ELSE b::date - a::date END $$;
CREATE OR REPLACE FUNCTION tsql.datediff(p text, a text, b text) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datediff(p, tsql.dt(a), tsql.dt(b)) $$;
CREATE OR REPLACE FUNCTION tsql.datediff(p text, a timestamp, b text) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datediff(p, a, tsql.dt(b)) $$;
CREATE OR REPLACE FUNCTION tsql.datediff(p text, a text, b timestamp) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datediff(p, tsql.dt(a), b) $$;

CREATE OR REPLACE FUNCTION tsql.col_length(t text, c text) RETURNS integer LANGUAGE sql STABLE AS $$
  SELECT (CASE WHEN a.attlen > 0 THEN a.attlen WHEN a.atttypmod > 4 THEN a.atttypmod - 4 ELSE -1 END)::int
  FROM pg_attribute a JOIN pg_class r ON r.oid = a.attrelid JOIN pg_namespace n ON n.oid = r.relnamespace
  WHERE n.nspname = 'public' AND r.relname = regexp_replace(lower(translate(t, '[]""', '')), '^dbo\.', '')
    AND a.attname = lower(translate(c, '[]""', '')) AND a.attnum > 0 AND NOT a.attisdropped $$;

CREATE OR REPLACE VIEW tsql.sysobjects AS
  SELECT coalesce(o.orig, r.relname)::citext AS name, r.oid::int AS id,
         (CASE r.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS xtype, (CASE r.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS type
  FROM pg_class r JOIN pg_namespace n ON n.oid = r.relnamespace LEFT JOIN tsql.names o ON o.lname = r.relname AND o.kind = 'T'
  WHERE n.nspname = 'public' AND r.relkind IN ('r', 'v', 'p')
  UNION ALL SELECT name, 0, 'P'::citext, 'P'::citext FROM tsql.procs
  UNION ALL SELECT coalesce(o.orig, p.proname)::citext, p.oid::int, 'FN'::citext, 'FN'::citext
  FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace LEFT JOIN tsql.names o ON o.lname = p.proname AND o.kind = 'F'
  WHERE n.nspname = 'dbo';
CREATE OR REPLACE FUNCTION tsql.object_id(s text) RETURNS integer LANGUAGE sql STABLE AS $$
  SELECT min(id) FROM tsql.sysobjects WHERE name = regexp_replace(translate(s, '[]', ''), '^dbo\.', '', 'i')::citext $$;

CREATE OR REPLACE FUNCTION tsql.concat(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT a || b $$;
CREATE OR REPLACE FUNCTION tsql.adddays(a timestamp, b integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT a + make_interval(days => b) $$;
CREATE OR REPLACE FUNCTION tsql.subdays(a timestamp, b integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT a - make_interval(days => b) $$;
CREATE OR REPLACE FUNCTION tsql.booleq(a boolean, b integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a = (b <> 0) $$;
CREATE OR REPLACE FUNCTION tsql.boolne(a boolean, b integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a <> (b <> 0) $$;
CREATE OR REPLACE FUNCTION tsql.inteqbool(a integer, b boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT (a <> 0) = b $$;
CREATE OR REPLACE FUNCTION tsql.intnebool(a integer, b boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT (a <> 0) <> b $$;
CREATE OR REPLACE FUNCTION tsql.inteqtext(a integer, b text) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a = btrim(b)::integer $$;
CREATE OR REPLACE FUNCTION tsql.texteqint(a text, b integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT btrim(a)::integer = b $$;
CREATE OR REPLACE FUNCTION tsql.intnetext(a integer, b text) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT a <> btrim(b)::integer $$;
CREATE OR REPLACE FUNCTION tsql.textneint(a text, b integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT btrim(a)::integer <> b $$;

DO $do$
DECLARE op text; fn text; r text[];
BEGIN
  -- Each operator and cast is made when missing, so that a database made by an older stand-in gets the new ones.
  FOREACH op IN ARRAY ARRAY['=', '<>', '<', '>', '<=', '>='] LOOP
    fn := 'tsql.tscmp' || md5(op);
    EXECUTE format('CREATE OR REPLACE FUNCTION %s(a timestamp, b text) RETURNS boolean LANGUAGE sql STABLE AS $f$ SELECT a %s tsql.dt(b) $f$', fn, op);
    EXECUTE format('CREATE OR REPLACE FUNCTION %s(a text, b timestamp) RETURNS boolean LANGUAGE sql STABLE AS $f$ SELECT tsql.dt(a) %s b $f$', replace(fn, 'tscmp', 'txcmp'), op);
  END LOOP;
  FOREACH r SLICE 1 IN ARRAY ARRAY[
    ['+', 'text', 'text', 'tsql.concat'], ['+', 'timestamp', 'integer', 'tsql.adddays'], ['-', 'timestamp', 'integer', 'tsql.subdays'],
    ['=', 'boolean', 'integer', 'tsql.booleq'], ['<>', 'boolean', 'integer', 'tsql.boolne'],
    ['=', 'integer', 'boolean', 'tsql.inteqbool'], ['<>', 'integer', 'boolean', 'tsql.intnebool'],
    ['=', 'integer', 'text', 'tsql.inteqtext'], ['=', 'text', 'integer', 'tsql.texteqint'],
    ['<>', 'integer', 'text', 'tsql.intnetext'], ['<>', 'text', 'integer', 'tsql.textneint'],
    ['=', 'timestamp', 'text', 'tsql.tscmp' || md5('=')], ['<>', 'timestamp', 'text', 'tsql.tscmp' || md5('<>')],
    ['<', 'timestamp', 'text', 'tsql.tscmp' || md5('<')], ['>', 'timestamp', 'text', 'tsql.tscmp' || md5('>')],
    ['<=', 'timestamp', 'text', 'tsql.tscmp' || md5('<=')], ['>=', 'timestamp', 'text', 'tsql.tscmp' || md5('>=')],
    ['=', 'text', 'timestamp', 'tsql.txcmp' || md5('=')], ['<>', 'text', 'timestamp', 'tsql.txcmp' || md5('<>')],
    ['<', 'text', 'timestamp', 'tsql.txcmp' || md5('<')], ['>', 'text', 'timestamp', 'tsql.txcmp' || md5('>')],
    ['<=', 'text', 'timestamp', 'tsql.txcmp' || md5('<=')], ['>=', 'text', 'timestamp', 'tsql.txcmp' || md5('>=')]] LOOP
    IF to_regoperator(format('tsql.%s(%s,%s)', r[1], r[2], r[3])) IS NULL THEN
      EXECUTE format('CREATE OPERATOR tsql.%s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = %s)', r[1], r[2], r[3], r[4]);
    END IF;
  END LOOP;
  IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'text'::regtype AND casttarget = 'timestamp'::regtype) THEN
    CREATE CAST (text AS timestamp) WITH FUNCTION tsql.dt(text) AS ASSIGNMENT;
  END IF;
  UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype AND castcontext <> 'a';
  UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'boolean'::regtype AND casttarget = 'integer'::regtype AND castcontext <> 'a';
END $do$;
"
End Class
