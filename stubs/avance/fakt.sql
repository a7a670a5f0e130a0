-- Stand-in for an Avance invoicing (fakt) database, run by the OLE DB stand-in: the tables and columns
-- the statistics export reads, a few rows each. Made with: sqlite3 fakt001.db < fakt.sql
-- Registerversion 170 or above selects the id-based sales export, below 170 the number band.
-- ArtLev.Primär holds 1 as SQL Server's bit does; a Jet file keeps True as -1 (see jet.sql).
CREATE TABLE Version (Registerversion INT);
INSERT INTO Version VALUES (170);

CREATE TABLE Logg (Id INTEGER PRIMARY KEY, Datum DATETIME, Händelse TEXT);
INSERT INTO Logg VALUES (1, '2025-03-02 00:00:00', 'Uppdatering 8.6');

CREATE TABLE BasFakt1 (MomsProcent_1 DOUBLE, MomsProcent_2 DOUBLE, MomsProcent_3 DOUBLE, MomsProcent_4 DOUBLE, MomsProcent_5 DOUBLE);
INSERT INTO BasFakt1 VALUES (25, 12, 6, 0, 0);

CREATE TABLE Grupp (Artikelgrupp INT, Kundgrupp INT, Namn TEXT);
INSERT INTO Grupp VALUES (10, NULL, 'Verktyg'), (20, NULL, 'Förbrukning'), (NULL, 1, 'Privat'), (NULL, 2, 'Företag');

CREATE TABLE Varugrupp (Varugrupp INT, Namn TEXT);
INSERT INTO Varugrupp VALUES (100, 'Handverktyg'), (200, 'Skruv');

CREATE TABLE Lagerställe (LagerStälleID INT, Namn TEXT, ExportidSuffix TEXT);
INSERT INTO Lagerställe VALUES (1, 'Centrallager', 'C'), (2, 'Butik', NULL);

CREATE TABLE Kampanj (KampanjNr INT, KampanjNamn TEXT, PortalNr INT);
INSERT INTO Kampanj VALUES (5, 'Vårkampanj', 77);

CREATE TABLE Art (ArtikelNr TEXT, Benämning TEXT, Artikelgrupp INT, Varugrupp INT, Medelpris DOUBLE, RevideradDag DATETIME);
INSERT INTO Art VALUES ('HAM1', 'Hammare', 10, 100, 80.5, '2025-03-01 00:00:00'),
  ('SKR9', 'Skruv 9 mm', 20, 200, 0.75, '2025-01-10 00:00:00');

CREATE TABLE ArtLev (ArtikelNr TEXT, LevNr TEXT, Primär BIT);
INSERT INTO ArtLev VALUES ('HAM1', 'L100', 1), ('HAM1', 'L200', 0), ('SKR9', 'L300', 0);

CREATE TABLE Kund (KundNr TEXT, Namn TEXT, Ort TEXT, Kundgrupp INT, RevideradDag DATETIME);
INSERT INTO Kund VALUES ('$MALL$', 'Mall', NULL, NULL, '2025-03-01 00:00:00'),
  ('K1', 'Anna Berg', 'Umeå', 1, '2025-03-01 00:00:00'),
  ('K2', 'Bygg AB', 'Luleå', 2, '2025-02-15 00:00:00');

CREATE TABLE FaktHstH (Id INTEGER PRIMARY KEY, FakturaNr INT, KontantNr INT, OrderNr INT, KundNr TEXT,
  MomsSättning INT, OffertDatum DATETIME, OrderDatum DATETIME, OffertGiltigDatum DATETIME, Levdatum DATETIME,
  Datum DATETIME, Vår_referens TEXT, LagerStälleID INT, Valuta TEXT, Kurs DOUBLE);
INSERT INTO FaktHstH VALUES
  (1, 1001, NULL, 501, 'K1', 1, NULL, '2025-02-27 00:00:00', NULL, '2025-03-01 00:00:00', '2025-03-01 00:00:00', 'Eva', 1, 'SEK', 1),
  (2, 1002, 7, 502, 'K2', 0, '2025-02-20 00:00:00', '2025-03-01 00:00:00', '2025-03-20 00:00:00', '2025-03-02 00:00:00', '2025-03-02 00:00:00', 'Olle', 2, 'SEK', 1),
  (3, 1003, NULL, 503, 'K2', 0, NULL, '2025-03-03 00:00:00', NULL, NULL, '2025-03-03 00:00:00', 'Eva', 1, 'EUR', 11.5);

CREATE TABLE FaktHstK (FakturaNr INT, OrderNr INT, Rad INT, Typ INT, InnehållsTyp INT, ArtikelNr TEXT, Benämning TEXT,
  Levererat DOUBLE, aPris DOUBLE, RekPris DOUBLE, Rabatt DOUBLE, RabattBelopp DOUBLE, RabattFördelad DOUBLE,
  Anskaffning DOUBLE, Belopp DOUBLE, MomsBelopp DOUBLE, Moms INT, KampanjNr INT, KampanjNamn TEXT,
  Konto TEXT, Kställe TEXT, Kbärare TEXT);
INSERT INTO FaktHstK VALUES
  (1001, 501, 1, 0, 0, 'HAM1', 'Hammare', 2, 125, 150, 0, 0, NULL, 80.5, 250, 50, 0, 5, 'Rad-kampanj', '3010', '10', NULL),
  (1001, 501, 2, 0, 0, 'SKR9', 'Skruv 9 mm', 100, 1, NULL, 10, 10, 2.5, 0.75, 90, 22.5, 0, NULL, NULL, '3010', '10', NULL),
  (1002, 502, 1, 0, 0, 'HAM1', 'Hammare', 1, 100, 150, 0, 0, 5, 80.5, 100, 25, 0, NULL, 'Rad-kampanj', '3010', NULL, NULL),
  (1003, 503, 1, 0, 0, 'HAM1', 'Hammare', 3, 10, NULL, 0, 0, NULL, 8, 30, 7.5, 0, 5, NULL, '3011', NULL, NULL),
  (1003, 503, 2, 5, 1, NULL, 'Frakt', 1, 5, NULL, 0, 0, NULL, 0, 5, 1.25, 0, NULL, NULL, '3540', NULL, NULL);
