-- SqlServerStandIn: a stand-in for SQL Server, used only to run the project here. It speaks enough
-- TDS for System.Data.SqlClient and hands the work to PostgreSQL. This script is loaded into the
-- PostgreSQL database when it is made, so that the control's T-SQL runs unchanged.
CREATE FUNCTION str(numeric) RETURNS text AS $$ SELECT lpad(round($1)::text, 10) $$ LANGUAGE sql IMMUTABLE;
CREATE FUNCTION tsql_concat(text, text) RETURNS text AS $$ SELECT $1 || $2 $$ LANGUAGE sql IMMUTABLE;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
CREATE DOMAIN datetime AS timestamp;
