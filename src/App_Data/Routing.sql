-- Sample Routing database: grades, grade groups, schools and the district.
CREATE TABLE GRADEGROUP (GRADEGROUP TEXT PRIMARY KEY, GIS_DISTRICTBNDRYFILENAME TEXT, GIS_WALKBNDRYFILENAME TEXT);
INSERT INTO GRADEGROUP VALUES ('ELEM', 'dv.shp', 'walk_elem.shp'), ('MID', 'dv.shp', 'walk_mid.shp'), ('HIGH', 'dv.shp', 'walk_high.shp');

CREATE TABLE Grade (Grade TEXT PRIMARY KEY, GRADEGROUP TEXT, Active BOOLEAN, WEBGRADE BOOLEAN);
INSERT INTO Grade VALUES ('K', 'ELEM', TRUE, TRUE), ('01', 'ELEM', TRUE, TRUE), ('02', 'ELEM', TRUE, TRUE),
  ('06', 'MID', TRUE, TRUE), ('09', 'HIGH', TRUE, FALSE), ('PS', 'ELEM', FALSE, TRUE);

CREATE TABLE SCHOOL (SCHOOL TEXT PRIMARY KEY, SCHOOLNAME TEXT, ADDR1 TEXT, PHONE TEXT);
INSERT INTO SCHOOL VALUES ('LIN', 'Lincoln Elementary', '400 ELM ST', '(555) 555-0140'),
  ('WAS', 'Washington Middle', '600 OAK AVE', '(555) 555-0160');

CREATE TABLE District (DistName TEXT, Addr1 TEXT, Addr2 TEXT, City TEXT, State TEXT, Zip TEXT, Phone TEXT);
INSERT INTO District VALUES ('Springfield Unified School District', '100 Main Street', NULL, 'Springfield', 'IL', '62701', '(555) 555-0100');
