-- Stand-in for SQL Server's built-in functions, for PostgreSQL.
--
-- The code was written for SQL Server. Here PostgreSQL stands in for it, and this script gives
-- PostgreSQL the T-SQL built-in functions that the code's own SQL calls (in SQL text or by name
-- through cQueryGen.cExpFuncion) and that PostgreSQL lacks or has with other arguments. Each
-- function behaves as its T-SQL original. It is loaded before db/*.sql.
--
-- Not here, because no function can stand in for them: CONVERT(type, ...) and DATEADD(part, ...)
-- take a type or a date part as first argument, and @@IDENTITY is not a function call (the
-- Npgsql path of cbasedatos.CrearComando rewrites these forms of the given SQL).

-- SQL Server's default collation compares text without regard to case: the name columns that
-- the code compares in another case than the one stored are CITEXT in db/.
CREATE EXTENSION IF NOT EXISTS citext;

-- ISNULL(check, replacement): check when it is not NULL, else replacement. T-SQL converts the
-- replacement to the type of check; here both go to their common type.
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';

-- GETDATE(): the server's local date and time, without time zone, fixed for the statement.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp(3)
    LANGUAGE sql STABLE AS 'SELECT statement_timestamp()::timestamp(3)';

-- DATALENGTH(expression): number of bytes used to store the value; NULL for NULL.
CREATE OR REPLACE FUNCTION datalength(bytea) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1)';
CREATE OR REPLACE FUNCTION datalength(text) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1)';

-- YEAR(date): the year part as an integer.
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer';

-- PWDCOMPARE(clear_text, password_hash): 1 when clear_text hashes to password_hash, 0 when not,
-- NULL when an argument is NULL or the hash is not of the form PWDENCRYPT makes: version 0x0200,
-- a 4-byte salt, then SHA2_512 of the clear text in UTF-16LE followed by the salt.
CREATE OR REPLACE FUNCTION pwdcompare(clear_text text, password_hash bytea) RETURNS integer
    LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    utf16 bytea := ''::bytea;
    cp integer;
    unit integer;
BEGIN
    IF clear_text IS NULL OR password_hash IS NULL OR length(password_hash) <> 70
       OR get_byte(password_hash, 0) <> 2 OR get_byte(password_hash, 1) <> 0 THEN
        RETURN NULL;
    END IF;
    FOR i IN 1 .. char_length(clear_text) LOOP
        cp := ascii(substr(clear_text, i, 1));
        IF cp > 65535 THEN
            -- Outside the basic plane: a surrogate pair.
            unit := 55296 + ((cp - 65536) >> 10);
            utf16 := utf16 || decode(lpad(to_hex(unit & 255), 2, '0') || lpad(to_hex(unit >> 8), 2, '0'), 'hex');
            cp := 56320 + ((cp - 65536) & 1023);
        END IF;
        utf16 := utf16 || decode(lpad(to_hex(cp & 255), 2, '0') || lpad(to_hex(cp >> 8), 2, '0'), 'hex');
    END LOOP;
    RETURN CASE WHEN sha512(utf16 || substring(password_hash FROM 3 FOR 4)) = substring(password_hash FROM 7)
                THEN 1 ELSE 0 END;
END
$$;

-- text < number: T-SQL converts the character value to the number's type before comparing
-- (data type precedence), so a digit stamp kept as text compares with an unquoted number, as in
-- cAuditoria.LimpiaHistorial's "FECHAHORA < 20250101000000". PostgreSQL has no such operator.
CREATE OR REPLACE FUNCTION tsql_texto_menor_que_numero(text, bigint) RETURNS boolean
    LANGUAGE sql IMMUTABLE AS 'SELECT $1::bigint < $2';
CREATE OPERATOR < (LEFTARG = text, RIGHTARG = bigint, FUNCTION = tsql_texto_menor_que_numero);

-- LOWER(number): T-SQL converts the number to text, and converts that text back to a number
-- when it is compared with one, so on a number LOWER changes nothing; here it returns the number,
-- and cSQLDesigner.DeleteBloquesPA's "LOWER(TABID) IN (SELECT LOWER(ID) ... AND LOWER(TIPO) = 1)"
-- compares as in T-SQL.
CREATE OR REPLACE FUNCTION lower(integer) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT $1';
