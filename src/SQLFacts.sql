-- The default tool: facts about the chosen database, its tables, columns and views.
-- Each SELECT follows its marker line: the marker, "No.", a two-digit key and the name.

-- SQLFacts No.01 Tables
SELECT T.TABLE_SCHEMA AS "Schema", T.TABLE_NAME AS "Table"
FROM INFORMATION_SCHEMA.TABLES AS T
WHERE T.TABLE_TYPE = 'BASE TABLE' AND T.TABLE_SCHEMA NOT IN ('pg_catalog', 'information_schema')
ORDER BY T.TABLE_SCHEMA, T.TABLE_NAME;

-- SQLFacts No.02 Columns
SELECT C.TABLE_SCHEMA AS "Schema", C.TABLE_NAME AS "Table", C.ORDINAL_POSITION AS "Position",
       C.COLUMN_NAME AS "Column", C.DATA_TYPE AS "Type", C.IS_NULLABLE AS "Nullable"
FROM INFORMATION_SCHEMA.COLUMNS AS C
WHERE C.TABLE_SCHEMA NOT IN ('pg_catalog', 'information_schema')
ORDER BY C.TABLE_SCHEMA, C.TABLE_NAME, C.ORDINAL_POSITION;

-- SQLFacts No.03 Views
SELECT V.TABLE_SCHEMA AS "Schema", V.TABLE_NAME AS "View"
FROM INFORMATION_SCHEMA.VIEWS AS V
WHERE V.TABLE_SCHEMA NOT IN ('pg_catalog', 'information_schema')
ORDER BY V.TABLE_SCHEMA, V.TABLE_NAME;
