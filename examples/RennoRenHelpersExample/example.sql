-- The example's database: articles and the sequence counter table their numbers come from.
-- Make it with: sqlite3 shop.mdb < example.sql
CREATE TABLE Article (Id INTEGER PRIMARY KEY, ArticleNo INTEGER, Name TEXT, Price REAL, CreatedDate DATETIME, RevisionDate DATETIME);
CREATE TABLE CYNORIXSequenceCounter (SequenceName TEXT PRIMARY KEY, CounterValue INTEGER, StepValue INTEGER, CreatedDate DATETIME, RevisionDate DATETIME);
INSERT INTO Article VALUES (1, 1001, 'Skruv M6', 1.5, '2025-01-10 08:00:00', NULL);
INSERT INTO Article VALUES (2, 1002, 'Mutter M6', 0.8, '2025-01-10 08:00:00', NULL);
INSERT INTO CYNORIXSequenceCounter VALUES ('Article.ArticleNo', 1002, 1, '2025-01-10 08:00:00', NULL);
