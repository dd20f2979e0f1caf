-- Dati di prova per SytaVan (stubs/seed): la seconda azienda ha gia' tb_codiva27 con dei suggerimenti.
ALTER TABLE dbo.tabciva ADD tb_codiva27 smallint NOT NULL DEFAULT 0;
UPDATE dbo.tabciva SET tb_codiva27 = 122 WHERE tb_codciva = 22;
UPDATE dbo.tabciva SET tb_codiva27 = 110 WHERE tb_codciva = 10;
