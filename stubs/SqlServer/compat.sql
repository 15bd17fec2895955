-- Stand-in for SQL Server (a TDS endpoint that hands the SQL to PostgreSQL), written for this
-- project's tests and local runs: the T-SQL functions and operators the app's SQL uses,
-- given to PostgreSQL. Run by the stand-in on the fresh "voucher" database before the schema.

-- ISNULL(a, b): the first argument unless it is NULL.
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;

-- ISNULL(number, '') as in IsNull(PV1.acpPayNo1, '') <> '': compared as text.
CREATE FUNCTION isnull(numeric, text) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1::text, $2) $$;

-- ISNULL(NULL, 'x') and ISNULL(text, 'x'): with only the two above, PostgreSQL could not choose between them.
CREATE FUNCTION isnull(text, text) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;

-- LTRIM of a number, e.g. LTRIM(P.acpPayYear + 1911): its digits as text.
CREATE FUNCTION ltrim(numeric) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;

-- STR(number): rounded to a whole number, right-justified in 10 characters ('**********' if longer).
CREATE FUNCTION str(numeric) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN length(round($1)::text) > 10 THEN '**********' ELSE lpad(round($1)::text, 10) END $$;

-- 'a' + 'b': string concatenation.
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
