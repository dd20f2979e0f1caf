-- Dati di prova per SytaVan (stubs/seed): il database cfg con aziende, Campi e regprop.
-- Variabile psql: porta (la porta dello stand-in, TDS_PORTA).
CREATE EXTENSION IF NOT EXISTS citext;

CREATE TABLE dbo.aziende (azcodaz citext PRIMARY KEY, az_adoconnect varchar(400));
INSERT INTO dbo.aziende VALUES
    ('DITTA1', 'Provider=SQLOLEDB.1;Data Source=127.0.0.1,' || :'porta' || ';Initial Catalog=ditta1;User ID=sa;Password=sytavan'),
    -- stringa nella codifica dei .cfg (CfgHelper.Decodifica), verso la porta 14330
    ('DITTA2', E'>\u001d\u0003\u001b\u000b\u000f\u0011#[FI--/99<Qqh>$0&fV\u001b68*)r\u007f}{c\u201ae\u201eg\u2021k\u2030\u2026\u2030\u0160\u0152\u201eW19M;D8\u2026eHTJ>>G\u2019JH\\]S\u00a1\u203a\u201aeTf\u2122sw\u00a1lgkakcU\u00ab\u2022gvwt]yh\u00b2}x|r|tfv|pukv|'),
    ('DITTA3', '');

CREATE TABLE dbo.campi (cb_nomtab citext, cb_nomcampo citext, cb_descampo citext, cb_tipocampo smallint, cb_size smallint);
INSERT INTO dbo.campi VALUES
    ('movord', 'mo_codiva', 'Codice IVA', 3, 2),
    ('movmag', 'mm_codiva', 'Codice IVA', 3, 2),
    ('movmag', 'mm_accodiva', 'Codice IVA acconto', 3, 2),
    ('testmag', 'tm_codiva', 'Codice IVA', 3, 2),
    ('anagra', 'an_codiva', 'Codice IVA', 3, 2),
    ('anagra', 'anagra.an_codese', 'Codice esenzione', 3, 2),
    ('ANAGRA', 'AN_CODIVA', 'Codice IVA', 3, 2),
    ('testff', 'tf_codiva', 'Codice IVA', 3, 2),
    ('impreven', 'ipr_codese', 'Codice esenzione', 3, 2),
    ('abbonam', 'ab_codiva', 'Codice IVA', 3, 2),
    ('movord', 'mo_causiva', 'Causale IVA', 3, 2),
    ('movord', 'mo_codiva4', 'Codice IVA', 3, 4),
    ('ttordini', 'tt_codiva', 'Codice IVA', 3, 2),
    ('moviva', 'mi_codiva', 'Codice IVA', 3, 2),
    ('tabciva', 'tb_codiva27', 'Codice IVA 2027', 3, 2),
    ('anagra', 'an_descr', 'Descrizione', 1, 40);

CREATE TABLE dbo.regprop (rp_liv1 citext, rp_liv2 citext, rp_nomprop citext, rp_valprop citext);
INSERT INTO dbo.regprop VALUES
    ('BSVEBOLL', 'OPZIONI', 'CodIvaOmaggi', '22'),
    ('BSVEBOLL', 'OPZIONI', 'DescrIvaOmaggi', 'nessuna'),
    ('BSVEBOLL', 'OPZIONI', 'CodIvaSpese', '0'),
    ('BS--HELP', 'OPZIONI', 'CodIvaAiuto', '10'),
    ('BSVEBOLL', 'OPZIONI', 'ControlloPIvaCodFis', '1'),
    ('BSVEBOLL', 'OPZIONI', 'DataIva', '01/01/2027');
