-- Stand-in for SQL Server on PostgreSQL: the built-ins and catalog view that the library's
-- T-SQL calls and PostgreSQL lacks, so that the given SQL runs unchanged. Below them, the two
-- tables that the TORTERIO.BLL stand-in (stubs/BLL.vb) reads its descriptions from.

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp';

CREATE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement LANGUAGE sql IMMUTABLE
  AS 'SELECT coalesce($1, $2)';

-- SQL Server's lower() takes a number and gives its text.
CREATE FUNCTION lower(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';

-- T-SQL joins texts with +.
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);

-- A bit column compares with a number in T-SQL.
CREATE FUNCTION bool_ne_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE
  AS 'SELECT $1::integer <> $2';
CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = bool_ne_int);

CREATE SCHEMA dbo;
-- Text in the form yyyyMMddHHmmss to its timestamp.
CREATE FUNCTION dbo.FromX14Date(text) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT
  AS $$SELECT to_timestamp($1, 'YYYYMMDDHH24MISS')::timestamp$$;

CREATE SCHEMA sys;
-- The tables of the database by name, in the upper case that the library's SQL names them in.
CREATE VIEW sys.tables AS
  SELECT upper(tablename) AS name FROM pg_catalog.pg_tables WHERE schemaname = 'public';

-- Stand-in data for FMLiegenschaftsLayer.GetLiegDaten and FMObjektLayer.GetObjektDaten.
CREATE TABLE T_FM_LIEGENSCHAFT (LiegId varchar(20) PRIMARY KEY, Bezeichnung varchar(255) NOT NULL);
CREATE TABLE T_FM_OBJEKT (ObjektKey varchar(30) PRIMARY KEY, Bezeichnung varchar(255) NOT NULL);
