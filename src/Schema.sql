-- Tables that the business objects' SQL reads or writes and that no class of src defines
-- (plain SQLite; only the columns the SQL names).
CREATE TABLE IF NOT EXISTS SAFLog (ID INTEGER PRIMARY KEY, TS DATETIME, Action INTEGER, Description TEXT, SAFType TEXT, RecID INTEGER, Name TEXT, DocDate INTEGER, IDSAFUser INTEGER);
