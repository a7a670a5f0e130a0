-- Test database for the table adapter tests (Jet mode on the OLE DB stand-in): customers,
-- their invoices and the sequence counter table.
CREATE TABLE Customer (Id INTEGER PRIMARY KEY, Name TEXT, Town TEXT, CreatedDate DATETIME, RevisionDate DATETIME);
CREATE TABLE Invoice (InvoiceId INTEGER PRIMARY KEY, CustomerId INTEGER, InvoiceNo INTEGER, Amount REAL, CreatedDate DATETIME, RevisionDate DATETIME);
CREATE TABLE CYNORIXSequenceCounter (SequenceName TEXT PRIMARY KEY, CounterValue INTEGER, StepValue INTEGER, CreatedDate DATETIME, RevisionDate DATETIME);
INSERT INTO Customer VALUES (1, 'Alfa AB', 'Umeå', '2024-01-10 08:00:00', '2024-01-10 08:00:00');
INSERT INTO Customer VALUES (2, 'Beta HB', NULL, '2024-01-10 08:00:00', '2025-06-01 12:00:00');
INSERT INTO Customer VALUES (3, 'Gamma KB', 'Luleå', '2025-03-01 09:30:00', NULL);
INSERT INTO Invoice VALUES (10, 1, 1, 100.0, '2024-02-01 10:00:00', NULL);
INSERT INTO Invoice VALUES (11, 2, 2, 250.5, '2025-06-02 10:00:00', NULL);
