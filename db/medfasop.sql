-- Practice database "medfasop": the tables, views and functions the given SQL reads (PostgreSQL).
CREATE SCHEMA dbo;

-- SQL Server stores 1 and 0 into a bit column (SQL.vb writes them so): let an integer go into a boolean
-- column on assignment, as there.
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;

-- The user's language (E, F, G or I), kept here only; every *UserLanguage function answers in it.
CREATE TABLE dbo.T_UserLanguage (Lang char(1) NOT NULL);
INSERT INTO dbo.T_UserLanguage VALUES ('E');

CREATE FUNCTION dbo.uf_UserLanguage() RETURNS char(1) LANGUAGE sql STABLE AS
$$ SELECT Lang FROM dbo.T_UserLanguage LIMIT 1 $$;

CREATE TABLE dbo.T_Text (ID varchar PRIMARY KEY, TextE text, TextF text, TextG text, TextI text);

CREATE FUNCTION dbo.uf_Text() RETURNS TABLE (ID varchar, TextE text, TextF text, TextG text, TextI text)
LANGUAGE sql STABLE AS
$$ SELECT ID, TextE, TextF, TextG, TextI FROM dbo.T_Text $$;

CREATE FUNCTION dbo.uf_TextUserLanguage() RETURNS TABLE (ID varchar, TextU text) LANGUAGE sql STABLE AS
$$ SELECT ID, CASE dbo.uf_UserLanguage() WHEN 'F' THEN TextF WHEN 'G' THEN TextG WHEN 'I' THEN TextI ELSE TextE END
   FROM dbo.T_Text $$;

-- Texts with help: the part after "^".
CREATE VIEW dbo.v_Address4Help AS
SELECT ID, TextE, TextF, TextG, TextI FROM dbo.T_Text
WHERE TextE LIKE '%^%' OR TextF LIKE '%^%' OR TextG LIKE '%^%' OR TextI LIKE '%^%';

CREATE TABLE dbo.T_Option (ID varchar NOT NULL, Option int NOT NULL, TextE text, TextF text, TextG text, TextI text,
  PRIMARY KEY (ID, Option));

CREATE FUNCTION dbo.uf_OptionUserLanguage() RETURNS TABLE (ID varchar, TextU text, Option int) LANGUAGE sql STABLE AS
$$ SELECT ID, CASE dbo.uf_UserLanguage() WHEN 'F' THEN TextF WHEN 'G' THEN TextG WHEN 'I' THEN TextI ELSE TextE END, Option
   FROM dbo.T_Option $$;

CREATE TABLE dbo.T_MsgHandler (ID int PRIMARY KEY, MsgE text, MsgF text, MsgG text, MsgI text,
  HelpE text, HelpF text, HelpG text, HelpI text);

CREATE FUNCTION dbo.uf_MsgHandlerUserLanguage() RETURNS TABLE (ID int, MsgU text, HelpU text, HasHelp boolean)
LANGUAGE sql STABLE AS
$$ SELECT ID, MsgU, HelpU, COALESCE(HelpU, '') <> '' FROM (
     SELECT ID,
       CASE dbo.uf_UserLanguage() WHEN 'F' THEN MsgF WHEN 'G' THEN MsgG WHEN 'I' THEN MsgI ELSE MsgE END AS MsgU,
       CASE dbo.uf_UserLanguage() WHEN 'F' THEN HelpF WHEN 'G' THEN HelpG WHEN 'I' THEN HelpI ELSE HelpE END AS HelpU
     FROM dbo.T_MsgHandler) m $$;

CREATE TABLE dbo.T_CaseHistoryMeta (ID1 smallint NOT NULL, ID2 smallint NOT NULL,
  QuestionE text, QuestionF text, QuestionG text, QuestionI text, Sort smallint NULL, YesNo boolean NULL,
  PRIMARY KEY (ID1, ID2));

CREATE FUNCTION dbo.uf_CaseHistoryMetaUserLanguage()
RETURNS TABLE (ID1 smallint, ID2 smallint, QuestionU text, Sort smallint, YesNo boolean) LANGUAGE sql STABLE AS
$$ SELECT ID1, ID2,
     CASE dbo.uf_UserLanguage() WHEN 'F' THEN QuestionF WHEN 'G' THEN QuestionG WHEN 'I' THEN QuestionI ELSE QuestionE END,
     Sort, YesNo
   FROM dbo.T_CaseHistoryMeta $$;

CREATE TABLE dbo.T_ConsultationMeta (ID1 smallint NOT NULL, ID2 smallint NOT NULL,
  QuestionE text, QuestionF text, QuestionG text, QuestionI text, Sort smallint NULL, Formula text NULL,
  PRIMARY KEY (ID1, ID2));

CREATE FUNCTION dbo.uf_ConsultationMetaUserLanguage()
RETURNS TABLE (ID1 smallint, ID2 smallint, QuestionU text, Sort smallint, Formula text) LANGUAGE sql STABLE AS
$$ SELECT ID1, ID2,
     CASE dbo.uf_UserLanguage() WHEN 'F' THEN QuestionF WHEN 'G' THEN QuestionG WHEN 'I' THEN QuestionI ELSE QuestionE END,
     Sort, Formula
   FROM dbo.T_ConsultationMeta $$;

CREATE TABLE dbo.T_Formula2ID (F1 smallint NOT NULL, F2 smallint NOT NULL, R1 smallint NOT NULL, R2 smallint NOT NULL);

CREATE FUNCTION dbo.uf_Formula2ID() RETURNS TABLE (F1 smallint, F2 smallint, R1 smallint, R2 smallint)
LANGUAGE sql STABLE AS
$$ SELECT F1, F2, R1, R2 FROM dbo.T_Formula2ID $$;

-- False for NULL: a bit as it is, a text true when present.
CREATE FUNCTION dbo.uf_FALSENULL(x boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS
$$ SELECT COALESCE($1, false) $$;
CREATE FUNCTION dbo.uf_FALSENULL(x text) RETURNS boolean LANGUAGE sql IMMUTABLE AS
$$ SELECT $1 IS NOT NULL $$;

-- Columns of the dbo tables whose table name is LIKE pattern, with SQL Server's type numbers.
CREATE FUNCTION dbo.uf_TableColumnType(pattern text)
RETURNS TABLE (tab varchar, col varchar, xtype smallint, quote boolean) LANGUAGE sql STABLE AS
$$ SELECT c.table_name::varchar, c.column_name::varchar, t.xtype, t.xtype IN (231, 61)
   FROM information_schema.columns c
   JOIN information_schema.tables b ON b.table_schema = c.table_schema AND b.table_name = c.table_name
   CROSS JOIN LATERAL (SELECT (CASE c.data_type
       WHEN 'boolean' THEN 104 WHEN 'integer' THEN 56 WHEN 'bigint' THEN 127 WHEN 'smallint' THEN 52
       WHEN 'numeric' THEN 108 WHEN 'double precision' THEN 62 WHEN 'real' THEN 62
       WHEN 'timestamp without time zone' THEN 61 WHEN 'date' THEN 61
       ELSE 231 END)::smallint AS xtype) t
   WHERE c.table_schema = 'dbo' AND b.table_type = 'BASE TABLE' AND c.table_name ILIKE $1 $$;

-- Search key: upper case, letters and digits only.
CREATE FUNCTION dbo.uf_TEXTKEY(txt text, opt text) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT upper(regexp_replace($1, '[^[:alnum:]]', '', 'g')) $$;

CREATE SEQUENCE dbo.s_NEWIDS;
CREATE FUNCTION dbo.uf_NEWIDS() RETURNS bigint LANGUAGE sql AS
$$ SELECT nextval('dbo.s_NEWIDS') $$;

-- 0 when equal to the second (the caller's time comes as text without milliseconds), else -1 or 1.
CREATE FUNCTION dbo.uf_CompareDT(a timestamp, b timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN date_trunc('second', $1) = date_trunc('second', $2) THEN 0
               WHEN $1 < $2 THEN -1 ELSE 1 END $$;

CREATE VIEW dbo.v_CurrentDT AS SELECT LOCALTIMESTAMP::timestamp AS DateTime;

CREATE TABLE dbo.T_Patient (PID bigint PRIMARY KEY, Name varchar, FirstName varchar, Street varchar, Zip varchar,
  City varchar, Country varchar, Sex smallint, Born timestamp, Dead boolean, Weight numeric(5,1),
  UpdateUser varchar, UpdateTime timestamp);
CREATE TABLE dbo.T_Family (PID bigint NOT NULL, Relation varchar, Note text);
CREATE TABLE dbo.T_CaseHistoryText (PID bigint NOT NULL, ID1 smallint, ID2 smallint, Text text);
CREATE TABLE dbo.T_Vaccination (PID bigint NOT NULL, Vaccine varchar, Given timestamp);
CREATE TABLE dbo.T_PatientAddition (PID bigint NOT NULL, Addition text);
CREATE TABLE dbo.T_TreatmentTime (PID bigint NOT NULL, SID bigint, Started timestamp, Minutes int, Encode smallint);
CREATE TABLE dbo.T_Consultation (CID bigint PRIMARY KEY, PID bigint NOT NULL, Started timestamp);
CREATE TABLE dbo.T_Medicament (CID bigint NOT NULL, Medicament varchar);
CREATE TABLE dbo.T_ConsultationText (CID bigint NOT NULL, Text text);
CREATE TABLE dbo.T_ConsultationLink (CID bigint NOT NULL, Link varchar);
CREATE TABLE dbo.T_Insurer (TID bigint PRIMARY KEY, Insurer varchar);

CREATE TABLE dbo.T_Incident (CID bigint NOT NULL, Status varchar);
CREATE FUNCTION dbo.uf_Status4Incident(pcid bigint) RETURNS TABLE (Status varchar) LANGUAGE sql STABLE AS
$$ SELECT Status FROM dbo.T_Incident WHERE CID = $1 $$;

-- The patient's latest EBB status begun on or before the day (' dd.MM.yyyy').
CREATE TABLE dbo.T_EBB (PID bigint NOT NULL, Started date NOT NULL, Status varchar);
CREATE FUNCTION dbo.uf_Status4EBB(ppid bigint, pday text) RETURNS TABLE (Status varchar) LANGUAGE sql STABLE AS
$$ SELECT Status FROM dbo.T_EBB WHERE PID = $1 AND Started <= to_date(trim($2), 'DD.MM.YYYY')
   ORDER BY Started DESC LIMIT 1 $$;

-- Name FirstName, Street, Zip City and a foreign country, joined by linebreak.
CREATE FUNCTION dbo.uf_BillingAddress(ppid bigint, pcountry text, plinebreak text)
RETURNS TABLE (PID bigint, Address text) LANGUAGE sql STABLE AS
$$ SELECT PID, concat_ws($3, NULLIF(concat_ws(' ', Name, FirstName), ''), NULLIF(Street, ''),
     NULLIF(concat_ws(' ', Zip, City), ''), CASE WHEN Country <> $2 THEN NULLIF(Country, '') END)
   FROM dbo.T_Patient WHERE PID = $1 $$;
