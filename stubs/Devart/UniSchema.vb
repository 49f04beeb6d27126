' Part of the stand-in for Devart dotConnect Universal (not served here): the schema collections Tables,
' Columns, Indexes and IndexColumns of UniConnection.GetSchema, read by SQL from each database's catalog.
' Restrictions (@p0..@p3, Nothing for "all") and result columns per provider:
'   SQLite      (database, table, index)  Tables: Catalog, Name, Type; Columns: Name, TypeName,
'               CharacterMaximumLength, NumericPrecision, NumericScale, Nullable, DefaultValue, Position;
'               Indexes: Name, Unique; IndexColumns: Name.
'   MySQL       (database, table, column or index)  Tables: Database, Name, Type; Columns: Name, DataType,
'               Length, Precision, Scale, Nullable, DefaultValue, Position; Indexes: Index, IsUnique;
'               IndexColumns: Name.
'   PostgreSQL  (schema, table, column or index)  Tables: database, schema, name, tabletype; Columns: name,
'               typename, length, precision, scale, nullable, defaultvalue, position; Indexes: indexname,
'               isunique; IndexColumns: name.
'   SQL Server  (catalog, schema, table, column or index)  the INFORMATION_SCHEMA names; Indexes: index_name,
'               Unique; IndexColumns: column_name.
Imports System.Data
Imports System.Text.RegularExpressions

Namespace Global.Devart.Data.Universal
    Friend Module UniSchema
        Private Const BoolSql As String = "CASE WHEN {0} THEN 'True' ELSE 'False' END"

        Friend Function Query(provider As String, collectionName As String) As String
            Dim key As String = $"{provider}/{If(collectionName, "").ToLowerInvariant()}"
            Select Case key
                Case "sqlite/tables"
                    Return "SELECT 'main' AS Catalog, name AS Name, type AS Type FROM sqlite_master " &
                           "WHERE type IN ('table','view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' ORDER BY name"
                Case "sqlite/columns"
                    Return "SELECT m.name AS TableName, p.name AS Name, p.type AS TypeName, p.cid + 1 AS Position, " &
                           "CASE WHEN p.""notnull"" = 0 THEN 'True' ELSE 'False' END AS Nullable, p.dflt_value AS DefaultValue " &
                           "FROM sqlite_master m JOIN pragma_table_info(m.name) p " &
                           "WHERE m.type IN ('table','view') AND (@p1 IS NULL OR m.name = @p1) ORDER BY m.name, p.cid"
                Case "sqlite/indexes"
                    Return "SELECT m.name AS TableName, l.name AS Name, CASE WHEN l.""unique"" = 1 THEN 'True' ELSE 'False' END AS [Unique] " &
                           "FROM sqlite_master m JOIN pragma_index_list(m.name) l " &
                           "WHERE m.type = 'table' AND (@p1 IS NULL OR m.name = @p1) ORDER BY m.name, l.name"
                Case "sqlite/indexcolumns"
                    Return "SELECT m.name AS TableName, l.name AS IndexName, c.name AS Name, c.seqno + 1 AS Position " &
                           "FROM sqlite_master m JOIN pragma_index_list(m.name) l JOIN pragma_index_info(l.name) c " &
                           "WHERE m.type = 'table' AND (@p1 IS NULL OR m.name = @p1) AND (@p2 IS NULL OR l.name = @p2) " &
                           "ORDER BY m.name, l.name, c.seqno"
                Case "mysql/tables"
                    Return "SELECT TABLE_SCHEMA AS `Database`, TABLE_NAME AS Name, TABLE_TYPE AS Type FROM information_schema.TABLES " &
                           "WHERE TABLE_SCHEMA = IFNULL(@p0, DATABASE()) ORDER BY TABLE_NAME"
                Case "mysql/columns"
                    Return "SELECT TABLE_SCHEMA AS `Database`, TABLE_NAME AS `Table`, COLUMN_NAME AS Name, DATA_TYPE AS DataType, " &
                           "CHARACTER_MAXIMUM_LENGTH AS Length, NUMERIC_PRECISION AS `Precision`, NUMERIC_SCALE AS Scale, " &
                           String.Format(BoolSql, "IS_NULLABLE = 'YES'") & " AS Nullable, COLUMN_DEFAULT AS DefaultValue, ORDINAL_POSITION AS Position " &
                           "FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = IFNULL(@p0, DATABASE()) " &
                           "AND (@p1 IS NULL OR TABLE_NAME = @p1) AND (@p2 IS NULL OR COLUMN_NAME = @p2) ORDER BY TABLE_NAME, ORDINAL_POSITION"
                Case "mysql/indexes"
                    Return "SELECT DISTINCT TABLE_SCHEMA AS `Database`, TABLE_NAME AS `Table`, INDEX_NAME AS `Index`, " &
                           String.Format(BoolSql, "NON_UNIQUE = 0") & " AS IsUnique FROM information_schema.STATISTICS " &
                           "WHERE TABLE_SCHEMA = IFNULL(@p0, DATABASE()) AND (@p1 IS NULL OR TABLE_NAME = @p1) " &
                           "AND (@p2 IS NULL OR INDEX_NAME = @p2) ORDER BY TABLE_NAME, INDEX_NAME"
                Case "mysql/indexcolumns"
                    Return "SELECT TABLE_SCHEMA AS `Database`, TABLE_NAME AS `Table`, INDEX_NAME AS `Index`, COLUMN_NAME AS Name, " &
                           "SEQ_IN_INDEX AS Position FROM information_schema.STATISTICS " &
                           "WHERE TABLE_SCHEMA = IFNULL(@p0, DATABASE()) AND (@p1 IS NULL OR TABLE_NAME = @p1) " &
                           "AND (@p2 IS NULL OR INDEX_NAME = @p2) ORDER BY TABLE_NAME, INDEX_NAME, SEQ_IN_INDEX"
                Case "postgresql/tables"
                    Return "SELECT table_catalog AS database, table_schema AS ""schema"", table_name AS name, table_type AS tabletype " &
                           "FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog','information_schema') " &
                           "AND (@p0 IS NULL OR table_schema = @p0) ORDER BY table_name"
                Case "postgresql/columns"
                    Return "SELECT table_schema AS ""schema"", table_name AS tablename, column_name AS name, data_type AS typename, " &
                           "character_maximum_length AS length, numeric_precision AS ""precision"", numeric_scale AS scale, " &
                           String.Format(BoolSql, "is_nullable = 'YES'") & " AS nullable, column_default AS defaultvalue, ordinal_position AS position " &
                           "FROM information_schema.columns WHERE (@p0 IS NULL OR table_schema = @p0) AND (@p1 IS NULL OR table_name = @p1) " &
                           "AND (@p2 IS NULL OR column_name = @p2) ORDER BY table_name, ordinal_position"
                Case "postgresql/indexes"
                    Return "SELECT n.nspname AS ""schema"", t.relname AS tablename, i.relname AS indexname, " &
                           String.Format(BoolSql, "x.indisunique") & " AS isunique " & PgIndexFrom & " ORDER BY t.relname, i.relname"
                Case "postgresql/indexcolumns"
                    Return "SELECT n.nspname AS ""schema"", t.relname AS tablename, i.relname AS indexname, a.attname AS name, k.ord AS position " &
                           PgIndexFrom.Replace(" WHERE ", " CROSS JOIN LATERAL unnest(x.indkey::int2[]) WITH ORDINALITY AS k(attnum, ord) " &
                                               "JOIN pg_attribute a ON a.attrelid = t.oid AND a.attnum = k.attnum WHERE ") &
                           " ORDER BY t.relname, i.relname, k.ord"
                Case "sql server/tables"
                    Return "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES " &
                           "WHERE (@p0 IS NULL OR TABLE_CATALOG = @p0) AND (@p1 IS NULL OR TABLE_SCHEMA = @p1) " &
                           "AND (@p2 IS NULL OR TABLE_NAME = @p2) ORDER BY TABLE_NAME"
                Case "sql server/columns"
                    Return "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, COLUMN_DEFAULT, " &
                           String.Format(BoolSql, "IS_NULLABLE = 'YES'") & " AS IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, " &
                           "NUMERIC_PRECISION, NUMERIC_SCALE FROM INFORMATION_SCHEMA.COLUMNS " &
                           "WHERE (@p0 IS NULL OR TABLE_CATALOG = @p0) AND (@p1 IS NULL OR TABLE_SCHEMA = @p1) " &
                           "AND (@p2 IS NULL OR TABLE_NAME = @p2) AND (@p3 IS NULL OR COLUMN_NAME = @p3) ORDER BY TABLE_NAME, ORDINAL_POSITION"
                Case "sql server/indexes"
                    Return "SELECT DB_NAME() AS TABLE_CATALOG, s.name AS TABLE_SCHEMA, t.name AS TABLE_NAME, i.name AS index_name, " &
                           String.Format(BoolSql, "i.is_unique = 1") & " AS [Unique] " & SqlServerIndexFrom & " ORDER BY t.name, i.name"
                Case "sql server/indexcolumns"
                    Return "SELECT DB_NAME() AS TABLE_CATALOG, s.name AS TABLE_SCHEMA, t.name AS TABLE_NAME, i.name AS index_name, " &
                           "c.name AS column_name, ic.key_ordinal AS ordinal_position " &
                           SqlServerIndexFrom.Replace(" WHERE ", " JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id " &
                                                      "JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id WHERE ") &
                           " ORDER BY t.name, i.name, ic.key_ordinal"
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Const PgIndexFrom As String =
            "FROM pg_index x JOIN pg_class t ON t.oid = x.indrelid JOIN pg_class i ON i.oid = x.indexrelid " &
            "JOIN pg_namespace n ON n.oid = t.relnamespace WHERE (@p0 IS NULL OR n.nspname = @p0) " &
            "AND (@p1 IS NULL OR t.relname = @p1) AND (@p2 IS NULL OR i.relname = @p2)"

        Private Const SqlServerIndexFrom As String =
            "FROM sys.indexes i JOIN sys.tables t ON t.object_id = i.object_id JOIN sys.schemas s ON s.schema_id = t.schema_id " &
            "WHERE i.name IS NOT NULL AND (@p1 IS NULL OR s.name = @p1) AND (@p2 IS NULL OR t.name = @p2) " &
            "AND (@p3 IS NULL OR i.name = @p3)"

        ''' <summary>
        ''' SQLite keeps a column's declared type as written, e.g. "VARCHAR(50)" or "DECIMAL(10,2)": the name goes
        ''' to TypeName, one number to CharacterMaximumLength, two to NumericPrecision and NumericScale.
        ''' </summary>
        Friend Sub SplitSQLiteTypes(columns As DataTable)
            columns.Columns.Add("CharacterMaximumLength", GetType(Object))
            columns.Columns.Add("NumericPrecision", GetType(Object))
            columns.Columns.Add("NumericScale", GetType(Object))
            For Each row As DataRow In columns.Rows
                Dim m As Match = Regex.Match(If(TryCast(row("TypeName"), String), ""), "^\s*([^(]*?)\s*\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)")
                If m.Success Then
                    row("TypeName") = m.Groups(1).Value
                    If m.Groups(3).Success Then
                        row("NumericPrecision") = CInt(m.Groups(2).Value)
                        row("NumericScale") = CInt(m.Groups(3).Value)
                    Else
                        row("CharacterMaximumLength") = CInt(m.Groups(2).Value)
                    End If
                End If
            Next
        End Sub
    End Module
End Namespace
