-- The program's usage database (usage.mdb) in SQLite's DDL, for the Jet stand-in in stubs/. The
-- code's INSERT names no columns, so they stand in this order.
CREATE TABLE TblUsage (Player TEXT COLLATE NOCASE, Playlist TEXT COLLATE NOCASE, Type DOUBLE,
 Item TEXT COLLATE NOCASE, Start DATETIME, Stop DATETIME);
