-- Stand-in for Ease.mdb: a SQLite database with the tables the program reads.
CREATE TABLE tblPrivate (ID INTEGER PRIMARY KEY, Name TEXT);
INSERT INTO tblPrivate (Name) VALUES ('Ann'), ('Bob'), ('Cid');
CREATE TABLE tblCorporate (ID INTEGER PRIMARY KEY, Name TEXT);
INSERT INTO tblCorporate (Name) VALUES ('Acme'), ('Globex');
CREATE TABLE tblReceipt (ID INTEGER PRIMARY KEY, Amount REAL);
INSERT INTO tblReceipt (Amount) VALUES (10), (25.5), (7);
CREATE TABLE tblPledge (ID INTEGER PRIMARY KEY, Amount REAL);
INSERT INTO tblPledge (Amount) VALUES (100), (50);
CREATE TABLE tblSystemDefaults (ID INTEGER PRIMARY KEY, RepairDate DATETIME);
INSERT INTO tblSystemDefaults (RepairDate) VALUES ('2016-08-18 00:00:00');
