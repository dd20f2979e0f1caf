-- Stand-in di SQL Server per SytaVan (stubs/seed): le funzioni di SQL Server che il programma
-- usa, scritte per PostgreSQL. Caricate in ogni database del cluster.
CREATE SCHEMA IF NOT EXISTS dbo;
SELECT format('ALTER DATABASE %I SET search_path = dbo, public', current_database()) \gexec

-- Lunghezza in byte della colonna, NULL se tabella o colonna mancano.
CREATE FUNCTION public.col_length(tabella text, campo text) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN a.attlen > 0 THEN a.attlen::integer WHEN a.atttypmod > 4 THEN (a.atttypmod - 4) * 2 ELSE -1 END
    FROM pg_attribute a
    WHERE a.attrelid = to_regclass(lower(tabella)) AND a.attname = lower(campo) AND a.attnum > 0 AND NOT a.attisdropped
$$;

CREATE FUNCTION public.object_id(oggetto text) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT to_regclass(lower(oggetto))::oid::integer
$$;

CREATE FUNCTION public.object_schema_name(id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT n.nspname::text FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE c.oid = id::oid
$$;

-- Solo la descrizione di una colonna (MS_Description), che diventa COMMENT ON COLUMN.
CREATE PROCEDURE public.sp_addextendedproperty(name text, value text, level0type text, level0name text,
        level1type text, level1name text, level2type text, level2name text) LANGUAGE plpgsql AS $$
BEGIN
    IF upper(level0type) <> 'SCHEMA' OR upper(level1type) <> 'TABLE' OR upper(level2type) <> 'COLUMN' THEN
        RAISE EXCEPTION 'sp_addextendedproperty: only SCHEMA/TABLE/COLUMN is supported by this stand-in';
    END IF;
    EXECUTE format('COMMENT ON COLUMN %I.%I.%I IS %L', lower(level0name), lower(level1name), lower(level2name), value);
END
$$;
