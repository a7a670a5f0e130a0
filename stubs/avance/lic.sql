-- Stand-in for the Avance licence database, run by the OLE DB stand-in. Made with: sqlite3 CYNORIXLic.db < lic.sql
CREATE TABLE Licens (Kundnr TEXT);
INSERT INTO Licens VALUES ('4711');
