-- Tariff database "tarmed": the tables and functions the given SQL reads (PostgreSQL).
CREATE SCHEMA dbo;

CREATE TABLE dbo.T_CODIERUNG (PID bigint NOT NULL, SID bigint NOT NULL, Datum date NOT NULL, LNR varchar NOT NULL,
  Menge int, EBB boolean, Bereich int, Gruppe varchar, Encode smallint);
CREATE TABLE dbo.T_QTD (SID bigint PRIMARY KEY, QTD varchar);
CREATE TABLE dbo.T_LEISTUNG (TARBER int NOT NULL, LNR varchar NOT NULL, LMIN int, TYP smallint, EBB boolean,
  BEZE text, BEZF text, BEZG text, BEZI text, PRIMARY KEY (TARBER, LNR));

-- A service of a tariff area, its name in the language lang (day, sex and qtd are not used here).
CREATE FUNCTION dbo.uf_LEISTUNG1(ptarber int, plnr text, pday text, psex text, pqtd text, plang text)
RETURNS TABLE (LMIN int, TYP smallint, EBB boolean, BEZ text) LANGUAGE sql STABLE AS
$$ SELECT LMIN, TYP, EBB, CASE upper($6) WHEN 'F' THEN BEZF WHEN 'G' THEN BEZG WHEN 'I' THEN BEZI ELSE BEZE END
   FROM dbo.T_LEISTUNG WHERE TARBER = $1 AND LNR = $2 $$;
