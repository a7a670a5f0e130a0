-- Example Avance licence database for the OLE DB stand-in. Made with: sqlite3 CYNORIXLic.db < lic.sql
CREATE TABLE Licens (Kundnr TEXT);
INSERT INTO Licens VALUES ('4711');
