-- Stand-in for the T-SQL functions and operators that ValreTec's SQL uses and PostgreSQL lacks.
-- Loaded once into the public schema of the database by db/setup.sh.

-- STR(n): n rounded to a whole number, right-justified in 10 characters.
CREATE FUNCTION public.str(double precision) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT lpad(round($1)::bigint::text, 10) $$;

-- ISNULL(value, replacement)
CREATE FUNCTION public.isnull(anyelement, anyelement) RETURNS anyelement
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;

-- string + string, NULL when either side is NULL
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
