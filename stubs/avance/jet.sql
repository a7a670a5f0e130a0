-- Stand-in for a Jet (Access) Avance file, run after fakt.sql; Access keeps True as -1: sqlite3 fakt001.mdb < jet.sql
UPDATE ArtLev SET Primär = -1 WHERE Primär = 1;
