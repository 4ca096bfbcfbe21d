-- Test database: a District row as AppConfig reads it, typed rows with and without NULLs, a saved query.
CREATE TABLE District (DistName TEXT, DistAddr1 TEXT, DistAddr2 TEXT, DistCity TEXT, DistState TEXT, DistZip TEXT, DistPhone TEXT);
INSERT INTO District VALUES ('Test District', '1 School Rd', NULL, 'Springfield', 'IL', '62701', '555-0100');
CREATE TABLE Things (Name TEXT, Num INTEGER, Amount REAL, Flag BOOLEAN, Seen DATETIME);
INSERT INTO Things VALUES ('full', 42, 2.5, TRUE, '2024-03-05 08:30:00'), (NULL, NULL, NULL, NULL, NULL);
CREATE TABLE SavedQueries (Name TEXT, SQL TEXT);
INSERT INTO SavedQueries VALUES ('qThing', 'SELECT Name, Num FROM Things WHERE Num = ?');
