-- Creates the example database: sqlite3 example.db < example.sql
CREATE TABLE Orders (Customer TEXT, Product TEXT, Qty INTEGER, Amount REAL);
INSERT INTO Orders VALUES ('Ann', 'Paper', 10, 25.5);
INSERT INTO Orders VALUES ('Ann', 'Pens', 4, -3.2);
INSERT INTO Orders VALUES ('Bob', 'Ink', 2, 18);
INSERT INTO Orders VALUES ('Carl', 'Paper', 1, 0);
CREATE TABLE RunLog (RunBy TEXT, RunAt TEXT);
