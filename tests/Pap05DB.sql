-- The tests' database, created by the SQL Server stand-in when test.sh starts it.
CREATE TABLE Item (Id INTEGER PRIMARY KEY, Name NVARCHAR(50), Price DECIMAL(10,2), Updated DATETIME, Active BIT, Note NVARCHAR(50));
CREATE TABLE Item2026 (Id INTEGER PRIMARY KEY, Name NVARCHAR(50));
INSERT INTO Item VALUES (1, 'りんご', 120.5, '2026-01-02 03:04:05', 1, NULL);
INSERT INTO Item VALUES (2, 'みかん', 80, '2026-02-03 00:00:00', 0, NULL);
INSERT INTO Item VALUES (3, 'ぶどう', 300, '2026-03-04 00:00:00', 1, NULL);
INSERT INTO Item2026 VALUES (1, '2026年度');
