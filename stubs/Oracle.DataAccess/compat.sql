-- compat.sql: part of the Oracle.DataAccess stand-in (a stand-in for the Oracle client ODP.NET, handing on
-- to Npgsql and a local PostgreSQL server that stands in for the Oracle server). db/start.sh loads it before
-- the schema: the Oracle functions and dictionary views that the program's SQL names, made in PostgreSQL.
-- (TRUNC(n) and TRUNC(n, 0) PostgreSQL already has.)

-- NVL(a, b): b when a is NULL. NVL(numeric_col, 0), NVL(varchar_col, '') and the like.
CREATE FUNCTION NVL(a anycompatible, b anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE(a, b)';

-- DECODE(e, s1, r1, s2, r2, other): r1 when e equals s1, r2 when it equals s2, else other (as Oracle,
-- a NULL e matches a NULL search value). The results are text, as in DECODE(um.KUBN, 1, '売上', 2, '返品', '').
CREATE FUNCTION DECODE(e anycompatible, s1 anycompatible, r1 text,
                       s2 anycompatible, r2 text, other text) RETURNS text
    LANGUAGE sql IMMUTABLE AS
    'SELECT CASE WHEN e IS NOT DISTINCT FROM s1 THEN r1 WHEN e IS NOT DISTINCT FROM s2 THEN r2 ELSE other END';

-- TO_CHAR(n): the number as Oracle writes it, without trailing zeros (100.00 → 100, 0.5 → .5).
CREATE FUNCTION TO_CHAR(n numeric) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$SELECT regexp_replace(trim_scale(n)::text, '^(-?)0\.', '\1.')$$;

-- DUAL: one row, for SELECT ... FROM DUAL.
CREATE VIEW DUAL AS SELECT 'X'::varchar(1) AS DUMMY;

-- The data dictionary of the current schema, names upper-case as Oracle keeps them.
CREATE VIEW USER_TABLES AS
    SELECT UPPER(table_name)::varchar(128) AS TABLE_NAME
    FROM information_schema.tables
    WHERE table_schema = current_schema() AND table_type = 'BASE TABLE';

CREATE VIEW USER_TAB_COLUMNS AS
    SELECT UPPER(table_name)::varchar(128) AS TABLE_NAME, UPPER(column_name)::varchar(128) AS COLUMN_NAME
    FROM information_schema.columns
    WHERE table_schema = current_schema();
