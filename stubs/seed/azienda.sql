-- Dati di prova per SytaVan (stubs/seed): un database azienda, con tabciva senza tb_codiva27
-- e le tabelle con campi IVA in uso.
CREATE TABLE dbo.tabciva (tb_codciva smallint PRIMARY KEY, tb_desciva varchar(40), tb_tipiva char(1),
    tb_natura varchar(4), tb_aliq numeric(5, 2), tb_inded numeric(5, 2));
INSERT INTO dbo.tabciva VALUES
    (0, 'Nessuna IVA', 'N', 'N2', 0, 0),
    (4, 'IVA 4%', 'I', '', 4, 0),
    (10, 'IVA 10%', 'I', '', 10, 0),
    (22, 'IVA 22%', 'I', '', 22, 0),
    (41, 'Esente art. 10', 'E', 'N4', 0, 0),
    (99, 'Codice tecnico', 'N', '', 0, 0),
    (104, 'IVA 4% DL 10/2026', 'I', '', 4, 0),
    (110, 'IVA 10% DL 10/2026', 'I', '', 10, 0),
    (122, 'IVA 22% DL 10/2026', 'I', '', 22, 0),
    (141, 'Esente art. 10 DL 10/2026', 'E', 'N4', 0, 0),
    (222, 'IVA 22% indetraibile 50%', 'I', '', 22, 50),
    (1999, 'Codice tecnico', 'N', '', 0, 0);

CREATE TABLE dbo.anagra (an_conto integer PRIMARY KEY, an_descr varchar(40), an_codiva smallint, an_codese smallint);
INSERT INTO dbo.anagra VALUES
    (1, 'Cliente 22', 22, 4), (2, 'Cliente 10', 10, NULL), (3, 'Cliente 0', 0, NULL), (4, 'Cliente 99', 99, NULL),
    (5, 'Cliente 1999', 1999, NULL), (6, 'Cliente 555', 555, NULL), (7, 'Cliente senza', NULL, NULL);

CREATE TABLE dbo.movord (mo_riga integer PRIMARY KEY, mo_codiva smallint, mo_causiva smallint, mo_codiva4 integer, mo_flevas char(1));
INSERT INTO dbo.movord VALUES (1, 22, 104, 104, 'C'), (2, 22, 104, 104, 'S'), (3, 4, 104, 104, 'C');

CREATE TABLE dbo.tabtpbf (codditt varchar(12), tb_codtpbf smallint, tb_destpbf varchar(40), PRIMARY KEY (codditt, tb_codtpbf));
INSERT INTO dbo.tabtpbf VALUES ('SYTA', 1, 'Vendita');

CREATE TABLE dbo.testmag (codditt varchar(12), tm_tipork char(1), tm_anno smallint, tm_serie char(1), tm_numdoc integer,
    tm_datdoc timestamp, tm_tipobf smallint, tm_codiva smallint, PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc));
INSERT INTO dbo.testmag VALUES
    ('SYTA', 'A', 2027, 'A', 1, '2027-01-15', 1, 10),
    ('SYTA', 'A', 2026, 'A', 2, '2026-12-10', 1, 10),
    ('SYTA', 'A', 2027, 'A', 3, '2027-02-01', 9, 10);

CREATE TABLE dbo.movmag (codditt varchar(12), mm_tipork char(1), mm_anno smallint, mm_serie char(1), mm_numdoc integer,
    mm_riga integer, mm_codiva smallint, mm_accodiva smallint, PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga));
INSERT INTO dbo.movmag VALUES
    ('SYTA', 'A', 2027, 'A', 1, 1, 22, 222), ('SYTA', 'A', 2026, 'A', 2, 1, 22, 222), ('SYTA', 'A', 2027, 'A', 3, 1, 22, 222);

CREATE TABLE dbo.testff (tf_id integer PRIMARY KEY, tf_codiva smallint);
INSERT INTO dbo.testff VALUES (1, 22);

CREATE TABLE dbo.impreven (ipr_id integer PRIMARY KEY, ipr_codese smallint, ipr_status char(1));
INSERT INTO dbo.impreven VALUES (1, 41, 'E'), (2, 41, 'C');

CREATE TABLE dbo.moviva (mi_id integer PRIMARY KEY, mi_codiva smallint);
INSERT INTO dbo.moviva VALUES (1, 110);

CREATE TABLE dbo.ttordini (tt_id integer PRIMARY KEY, tt_codiva smallint);
INSERT INTO dbo.ttordini VALUES (1, 104);
