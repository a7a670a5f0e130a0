-- Run after fakt.sql for a Jet-style file (Access keeps True as -1): sqlite3 fakt001.mdb < jet.sql
UPDATE ArtLev SET Primär = -1 WHERE Primär = 1;
