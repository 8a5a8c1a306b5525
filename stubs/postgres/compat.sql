-- Stand-in for what Oracle has and orafce lacks, for the SQL of LORVATIA run on PostgreSQL (search_path "$user", public, oracle, pg_catalog).

-- to_char(d, f, nls): 'NLS_CALENDAR=''THAI BUDDHA''' writes the year in the Buddhist era (+543);
-- other settings (nls_date_language = English) change nothing here.
CREATE OR REPLACE FUNCTION public.to_char(d timestamp, f text, nls text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN nls ~* 'thai\s*buddha'
    THEN pg_catalog.to_char(d, regexp_replace(f, 'yyyy', '"' || (extract(year FROM d)::int + 543)::text || '"', 'gi'))
    ELSE pg_catalog.to_char(d, f) END
$$;

-- to_timestamp(t, f, nls): a Buddhist-era year in t is read back as the Christian year (-543).
CREATE OR REPLACE FUNCTION public.to_timestamp(t text, f text, nls text) RETURNS timestamp
LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
  p int := strpos(upper(f), 'YYYY');
BEGIN
  IF nls ~* 'thai\s*buddha' AND p > 0 AND length(t) >= p + 3 THEN
    t := substr(t, 1, p - 1) || lpad((substr(t, p, 4)::int - 543)::text, 4, '0') || substr(t, p + 4);
  END IF;
  RETURN pg_catalog.to_timestamp(t, f)::timestamp;
END $$;

-- Oracle turns text to a number where arithmetic needs one: '25670115' + 1, '25691218' - 5430000.
CREATE OR REPLACE FUNCTION public.text_plus_numeric(a text, b numeric) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT a::numeric + b $$;
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = numeric, FUNCTION = public.text_plus_numeric);
CREATE OR REPLACE FUNCTION public.text_minus_numeric(a text, b numeric) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT a::numeric - b $$;
CREATE OPERATOR public.- (LEFTARG = text, RIGHTARG = numeric, FUNCTION = public.text_minus_numeric);

-- nvl of text with a number (nvl(max(substr(code, -5)), 0)) gives text, as Oracle's does; text
-- with text stays as it was.
CREATE OR REPLACE FUNCTION public.nvl(a text, b integer) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, b::text) $$;
CREATE OR REPLACE FUNCTION public.nvl(a text, b text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, b) $$;

-- decode over a numeric column with integer keys (orafce's want one type).
CREATE OR REPLACE FUNCTION public.decode(e numeric, k1 numeric, r1 numeric, k2 numeric, r2 numeric, d numeric) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN e = k1 OR (e IS NULL AND k1 IS NULL) THEN r1 WHEN e = k2 OR (e IS NULL AND k2 IS NULL) THEN r2 ELSE d END $$;
CREATE OR REPLACE FUNCTION public.decode(e numeric, k1 numeric, r1 text, d text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN e = k1 OR (e IS NULL AND k1 IS NULL) THEN r1 ELSE d END $$;

-- trim of a number trims its text.
CREATE OR REPLACE FUNCTION public.btrim(a numeric) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.btrim(a::text) $$;

-- a number compared with text (a parameter value) compares as numbers, as in Oracle.
CREATE OR REPLACE FUNCTION public.numeric_le_text(a numeric, b text) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT a <= b::numeric $$;
CREATE OR REPLACE FUNCTION public.numeric_ge_text(a numeric, b text) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT a >= b::numeric $$;
CREATE OPERATOR public.<= (LEFTARG = numeric, RIGHTARG = text, FUNCTION = public.numeric_le_text);
CREATE OPERATOR public.>= (LEFTARG = numeric, RIGHTARG = text, FUNCTION = public.numeric_ge_text);

-- lpad of a number pads its text.
CREATE OR REPLACE FUNCTION public.lpad(a numeric, n integer) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.lpad(a::text, n) $$;

-- next_day(d, n) with a computed day number (to_number(x) + 1, Sunday = 1).
CREATE OR REPLACE FUNCTION public.next_day(d oracle.date, n numeric) RETURNS oracle.date
LANGUAGE sql STABLE AS $$ SELECT oracle.next_day(d, n::integer) $$;

-- with integers orafce's own decode serves; named here so the numeric one above is not a rival.
CREATE OR REPLACE FUNCTION public.decode(e integer, k1 integer, r1 text, d text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN e = k1 OR (e IS NULL AND k1 IS NULL) THEN r1 ELSE d END $$;

-- || as Oracle's: a NULL part counts as an empty string ('a' || NULL is 'a'); NULL || NULL is NULL.
CREATE OR REPLACE FUNCTION public.concat_oracle(a text, b text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN a IS NULL AND b IS NULL THEN NULL ELSE pg_catalog.textcat(coalesce(a, ''), coalesce(b, '')) END $$;
CREATE OPERATOR public.|| (LEFTARG = text, RIGHTARG = text, FUNCTION = public.concat_oracle);
