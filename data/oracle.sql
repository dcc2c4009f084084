-- The Oracle stand-in's database (the sysvar Service names its file).
CREATE TABLE tblOrder (RecNumber INTEGER);
INSERT INTO tblOrder (RecNumber) VALUES (0);
