-- Texts of CommonExample (form 949, message 9490) and the phone kinds, in the practice database (psql -d medfasop).
DELETE FROM dbo.T_Text WHERE ID LIKE '949%';
INSERT INTO dbo.T_Text (ID, TextE, TextG) VALUES
  ('949', 'Common example^!Pick a phone kind, type the number, then press Save.', 'Beispiel^!Telefonart wählen, Nummer eingeben, dann Speichern.'),
  ('949.LBLPHONE', 'Phone numbers', 'Telefonnummern'),
  ('949.BTNSAVE', 'Save^Store the numbers', 'Speichern^Nummern speichern');
DELETE FROM dbo.T_MsgHandler WHERE ID = 9490;
INSERT INTO dbo.T_MsgHandler (ID, MsgE, MsgG, HelpE, HelpG) VALUES
  (9490, 'Numbers saved: &1', 'Nummern gespeichert: &1', 'The numbers are kept in the order of the phone kinds, joined by ";".',
   'Die Nummern stehen in der Reihenfolge der Telefonarten, mit ";" verbunden.');
INSERT INTO dbo.T_Option (ID, Option, TextE, TextG) VALUES
  ('10.O.Phone', 1, 'Home', 'Privat'), ('10.O.Phone', 2, 'Office', 'Geschäft'), ('10.O.Phone', 3, 'Mobile', 'Mobil')
  ON CONFLICT DO NOTHING;
