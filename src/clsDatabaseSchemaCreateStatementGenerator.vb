' Produces CREATE TABLE and CREATE INDEX text in one of several SQL dialects, either by reading a
' live database's catalog over a Devart UniConnection or by mapping the columns of an ADO.NET
' DataTable. The two public properties switch on DBType and hand off to one private builder per
' dialect. The DataTable builders then call GetSQLType and FormatDefaultValue, which switch on
' DBType again, so DBType must be set before the call and must not change during it. Catalog
' readers open and close their own connection on each call, using ConnectionString. On an
' exception a builder returns an empty string, and every builder except FromDataTableSQLite also
' stores the message for LastError.
Imports System.Text
Imports Devart.Data.Universal

''' <summary>
''' Holds two settings and one error message, and builds each result from scratch, so one instance
''' can serve many tables as long as the properties are set first.
''' </summary>
Public Class clsDatabaseSchemaCreateStatementGenerator
    ''' <summary>
    ''' Used only by the five catalog readers, each of which opens its own UniConnection with it;
    ''' the DataTable path never connects. The MySQL reader also passes it to
    ''' ConnectionStringInstance when no schema is given.
    ''' </summary>
    Public Property ConnectionString As String = ""
    ''' <summary>
    ''' Read at call time by both entry properties and by GetSQLType and FormatDefaultValue, so
    ''' changing it between calls switches the dialect of the next result. SQLite applies when the
    ''' caller sets nothing.
    ''' </summary>
    Public Property DBType As DatabaseType = DatabaseType.SQLite

    ''' <summary>
    ''' Default property, so gen("Orders", "dbo") means gen.CreateStatement("Orders", "dbo"). SQLite
    ''' ignores SchemaName, and MySQL replaces an empty one with a value taken from the connection
    ''' string. SQL Server, PostgreSQL and Oracle use it unchanged, both in their catalog filters
    ''' and in the qualified names they write out.
    ''' </summary>
    Default Public ReadOnly Property CreateStatement(TableName As String, Optional SchemaName As String = "") As String
        Get
            Dim sResult As String = ""

            ' A DBType with no Case here leaves sResult empty, so the caller gets "" without
            ' LastError being touched; an empty result does not always mean an exception occurred.
            Select Case DBType
                Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                    sResult = SQLServer(TableName, SchemaName)
                Case DatabaseType.SQLite
                    sResult = SQLite(TableName)
                Case DatabaseType.MySQL
                    sResult = MySQL(TableName, SchemaName)
                Case DatabaseType.PostgreSQL
                    sResult = PostgreSQL(TableName, SchemaName)
                Case DatabaseType.Oracle
                    sResult = Oracle(TableName, SchemaName)
            End Select

            Return sResult

        End Get
    End Property

    ''' <summary>
    ''' Builds the statement from a DataTable's columns alone, with no database access, so
    ''' ConnectionString is not needed. Oracle and any other dialect without a Case fall to Case
    ''' Else and yield "".
    ''' </summary>
    Public ReadOnly Property CreateStatementFromDataTable(Table As DataTable) As String
        Get
            Dim sResult As String = ""

            ' Checked before dispatch because every builder writes Table.TableName into its CREATE
            ' TABLE line; a null table or an empty name returns "" and leaves LastError unchanged.
            If Table Is Nothing OrElse String.IsNullOrEmpty(Table.TableName) Then
                Return sResult ' Return empty string if no table or table name is empty
            End If

            Select Case DBType
                Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                    sResult = FromDataTableSQLServer(Table)
                Case DatabaseType.SQLite
                    sResult = FromDataTableSQLite(Table)
                Case DatabaseType.MySQL
                    sResult = FromDataTableMySQL(Table)
                Case DatabaseType.PostgreSQL
                    sResult = FromDataTablePostgreSQL(Table)
                Case Else
                    'Do nothing, return empty string
            End Select
            Return sResult

        End Get
    End Property

    ''' <summary>
    ''' Written by the Catch blocks of the catalog readers and of the SQL Server, MySQL and
    ''' PostgreSQL DataTable builders. Nothing clears it on success, so after a good call it may
    ''' still hold an older message; check the returned text before reading it.
    ''' </summary>
    Dim strLastError As String = ""

    ''' <summary>
    ''' Read-only view of strLastError; callers cannot reset it.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return strLastError
        End Get
    End Property


    ''' <summary>
    ''' Reads back the CREATE statements SQLite stored when the table and its indexes were made,
    ''' instead of rebuilding them from column metadata, so the output keeps the original text,
    ''' constraints included. The result is the table statement followed by one line per explicitly
    ''' created index.
    ''' </summary>
    Private Function SQLite(tableName As String) As String

        Try
            Dim sb As New StringBuilder()
            ' Connect to the database
            Using conn As New UniConnection(ConnectionString)
                conn.Open()

                ' Get the complete CREATE TABLE statement
                Dim createTableSql As String = ""
                ' sqlite_master holds one row per schema object; the table name is bound as a
                ' parameter, so a name containing quotes needs no escaping.
                Dim getCreateTableCmd As New UniCommand("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @table", conn)
                getCreateTableCmd.Parameters.Add("@table", tableName)
                ' ExecuteScalar returns Nothing when no row matches, and a NULL sql value arrives
                ' as DBNull, whose ToString is "". Either way, a missing table or one without
                ' stored text reaches the check below as an empty string.
                Dim result = getCreateTableCmd.ExecuteScalar()
                If result IsNot Nothing Then
                    createTableSql = result.ToString().Trim()
                End If

                If String.IsNullOrWhiteSpace(createTableSql) Then
                    ' Returns a SQL comment rather than "", so the text can still be shown or run;
                    ' LastError is not set on this path.
                    Return "-- Table not found or no definition available."
                End If

                ' Ensure semicolon at end
                sb.AppendLine($"{createTableSql};")

                ' Add CREATE INDEX statements
                Dim getIndexesCmd As New UniCommand("SELECT name, sql FROM sqlite_master WHERE type = 'index' AND tbl_name = @table AND sql IS NOT NULL", conn)
                getIndexesCmd.Parameters.Add("@table", tableName)

                ' The sql IS NOT NULL filter keeps only indexes made with CREATE INDEX, because
                ' the indexes SQLite builds for PRIMARY KEY and UNIQUE constraints have NULL sql
                ' and are already covered by the table statement. With no ORDER BY, the indexes
                ' come out in whatever order SQLite returns them.
                Using reader = getIndexesCmd.ExecuteReader()
                    While reader.Read()
                        ' Each stored statement is trimmed and given a closing semicolon, like the
                        ' table statement, so the whole result runs as one script.
                        Dim indexSql As String = reader("sql").ToString().Trim()
                        sb.AppendLine($"{indexSql};")
                    End While
                End Using

                conn.Close()
            End Using

            Return sb.ToString()
        Catch ex As Exception
            ' Err.Description holds the message of the exception just caught; any text already
            ' built in sb is dropped and the caller gets "".
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the DDL from SQL Server catalog views, since SQL Server keeps no stored CREATE
    ''' text. Four queries run in turn on one open connection: table description, columns, primary
    ''' key, then the other indexes, and their results are appended in that order. The output is an
    ''' optional comment line, one CREATE TABLE with an inline primary key constraint, and one
    ''' CREATE INDEX per remaining index, all qualified with the schema and table names as passed.
    ''' </summary>
    Private Function SQLServer(tableName As String, schemaName As String) As String

        Try
            Dim sb As New StringBuilder()
            ' Connect to the database
            Using conn As New UniConnection(ConnectionString)
                conn.Open()

                ' Get table description (if exists)
                Dim tableDescription As String = Nothing
                ' minor_id = 0 picks the property attached to the table itself; column
                ' descriptions carry the column's id in that field and are not read.
                Dim getTableDescriptionQuery As String =
                "SELECT ep.value FROM sys.extended_properties ep " &
                "INNER JOIN sys.tables t ON ep.major_id = t.object_id " &
                "INNER JOIN sys.schemas s ON t.schema_id = s.schema_id " &
                "WHERE ep.minor_id = 0 AND ep.name = 'MS_Description' " &
                "AND t.name = @TableName AND s.name = @SchemaName"
                Using getDescriptionCmd As New UniCommand(getTableDescriptionQuery, conn)
                    getDescriptionCmd.Parameters.Add("@TableName", tableName)
                    getDescriptionCmd.Parameters.Add("@SchemaName", schemaName)
                    Dim result = getDescriptionCmd.ExecuteScalar()
                    If result IsNot Nothing Then
                        ' A NULL value arrives as DBNull and becomes "", which the check below
                        ' treats like no description.
                        tableDescription = result.ToString()
                    End If
                End Using

                ' Add table description comment if it exists
                If Not String.IsNullOrEmpty(tableDescription) Then
                    sb.AppendLine($"-- {tableDescription}")
                End If

                ' Get table columns (SQL Server doesn't store the raw column definition, so it is constructed manually)
                Dim getColumnsQuery As String =
                "
            SELECT 
                c.name AS ColumnName,
                t.name AS DataType,
                c.max_length,
                c.precision,
                c.scale,
                c.is_nullable,
                c.is_identity,
                dc.definition AS DefaultDefinition
            FROM 
                sys.columns c
                JOIN sys.types t ON c.user_type_id = t.user_type_id
                JOIN sys.tables tb ON c.object_id = tb.object_id
                JOIN sys.schemas s ON tb.schema_id = s.schema_id
                LEFT JOIN sys.default_constraints dc ON c.default_object_id = dc.object_id
            WHERE 
                tb.name = @TableName AND s.name = @SchemaName
            ORDER BY c.column_id"

                ' Column definitions are collected first and joined later, so commas fall only
                ' between entries whatever the column count.
                Dim columns As New List(Of String)
                Using getColumnsCmd As New UniCommand(getColumnsQuery, conn)
                    getColumnsCmd.Parameters.Add("@TableName", tableName)
                    getColumnsCmd.Parameters.Add("@SchemaName", schemaName)

                    Using reader = getColumnsCmd.ExecuteReader()
                        While reader.Read()
                            Dim columnALine As New StringBuilder()
                            Dim columnName As String = reader("ColumnName").ToString()
                            ' Lower-cased so the type tests below can use lower-case literals;
                            ' type names therefore appear in lower case in the output, as in
                            ' "nvarchar(50)".
                            Dim dataType As String = reader("DataType").ToString().ToLower()
                            Dim isNullable As Boolean = CBool(reader("is_nullable"))
                            Dim isIdentity As Boolean = CBool(reader("is_identity"))
                            Dim defaultValue As String = Nothing

                            ' The LEFT JOIN gives DBNull for columns without a default constraint.
                            ' The definition is copied as SQL Server stores it, parentheses
                            ' included, so a default of 0 is written as DEFAULT ((0)).
                            If Not reader("DefaultDefinition") Is DBNull.Value Then
                                defaultValue = reader("DefaultDefinition").ToString()
                            End If

                            columnALine.Append($"[{columnName}] {dataType}")

                            ' Only these six types take a length; apart from the decimal and
                            ' fractional-second types handled next, every other type gets no size
                            ' suffix.
                            If dataType = "varchar" OrElse dataType = "nvarchar" OrElse dataType = "char" OrElse dataType = "nchar" OrElse dataType = "varbinary" OrElse dataType = "binary" Then
                                Dim maxLength As Integer = CInt(reader("max_length"))
                                ' max_length counts bytes, and the n-types use two bytes per
                                ' character, so an nvarchar(50) column reports 100 and is halved
                                ' back to 50. The value -1 stands for MAX and is kept as it is.
                                If dataType.StartsWith("n") And maxLength <> -1 Then
                                    maxLength = maxLength \ 2
                                End If
                                ' For example, varbinary with max_length -1 becomes
                                ' "varbinary(MAX)", and char with max_length 10 becomes
                                ' "char(10)".
                                columnALine.Append($"({IIf(maxLength = -1, "MAX", maxLength.ToString())})")
                            ElseIf dataType = "decimal" OrElse dataType = "numeric" Then
                                ' A decimal with precision 18 and scale 2 is written
                                ' "decimal(18,2)".
                                columnALine.Append($"({reader("precision")},{reader("scale")})")
                            ElseIf dataType = "datetime2" OrElse dataType = "time" OrElse dataType = "datetimeoffset" Then
                                ' For these types the fractional-second precision is held in scale.
                                columnALine.Append($"({reader("scale")})")
                            End If

                            ' Seed and increment are written as 1,1; the column query does not
                            ' read the identity's actual seed or step.
                            If isIdentity Then
                                columnALine.Append(" IDENTITY(1,1)")
                            End If

                            If defaultValue IsNot Nothing Then
                                columnALine.Append($" DEFAULT {defaultValue}")
                            End If

                            ' Parts are appended in the order type, identity, default, null rule,
                            ' giving lines such as "[Qty] int DEFAULT ((0)) NOT NULL"; nullable
                            ' columns get no NULL keyword.
                            columnALine.Append(If(isNullable, "", " NOT NULL"))

                            columns.Add(columnALine.ToString())
                        End While
                    End Using
                End Using

                ' Start CREATE TABLE statement
                sb.AppendLine($"CREATE TABLE [{schemaName}].[{tableName}] (")
                ' Joining with a comma, a newline and four spaces indents every column. If the
                ' table was not found, the list is empty and a statement with a blank body is
                ' still produced.
                sb.AppendLine($"    {String.Join($",{Environment.NewLine}    ", columns)}")

                ' Get primary key constraint
                Dim getPrimaryKeyQuery As String =
                "
            SELECT k.name AS ConstraintName, c.name AS ColumnName
            FROM sys.key_constraints k
            JOIN sys.index_columns ic ON k.unique_index_id = ic.index_id AND k.parent_object_id = ic.object_id
            JOIN sys.columns c ON ic.object_id = c.object_id AND ic.column_id = c.column_id
            JOIN sys.tables t ON k.parent_object_id = t.object_id
            JOIN sys.schemas s ON t.schema_id = s.schema_id
            WHERE k.type = 'PK' AND t.name = @TableName AND s.name = @SchemaName
            ORDER BY ic.key_ordinal"

                Dim primaryKeyColumns As New List(Of String)
                Dim primaryKeyName As String = Nothing
                ' Ordered by key_ordinal, so a composite key lists its columns in the key's own
                ' order; the constraint name is taken from the first row, since every row shares
                ' it.
                Using getPrimaryKeyCmd As New UniCommand(getPrimaryKeyQuery, conn)
                    getPrimaryKeyCmd.Parameters.Add("@TableName", tableName)
                    getPrimaryKeyCmd.Parameters.Add("@SchemaName", schemaName)

                    Using reader = getPrimaryKeyCmd.ExecuteReader()
                        While reader.Read()
                            If primaryKeyName Is Nothing Then
                                primaryKeyName = reader("ConstraintName").ToString()
                            End If
                            primaryKeyColumns.Add($"[{reader("ColumnName")}]")
                        End While
                    End Using
                End Using

                ' Add primary key constraint if it exists
                If primaryKeyColumns.Count > 0 Then
                    ' The last column line has no trailing comma, so this line supplies its own
                    ' leading one. The key is always written CLUSTERED; whether the real index is
                    ' clustered is not queried.
                    sb.AppendLine($"   ,CONSTRAINT [{primaryKeyName}] PRIMARY KEY CLUSTERED ({String.Join(", ", primaryKeyColumns)})")
                End If
                sb.AppendLine(");")

                ' Get indexes
                Dim getIndexesQuery As String =
                "
            SELECT 
                i.name AS IndexName,
                i.is_unique,
                ic.index_column_id,
                col.name AS ColumnName,
                ic.is_descending_key
            FROM 
                sys.indexes i
                JOIN sys.index_columns ic ON i.object_id = ic.object_id AND i.index_id = ic.index_id
                JOIN sys.columns col ON ic.object_id = col.object_id AND ic.column_id = col.column_id
                JOIN sys.tables tb ON i.object_id = tb.object_id
                JOIN sys.schemas s ON tb.schema_id = s.schema_id
            WHERE 
                tb.name = @TableName AND s.name = @SchemaName AND i.is_primary_key = 0 AND ic.is_included_column = 0
            ORDER BY i.name, ic.index_column_id"

                ' Both dictionaries are keyed by index name: one gathers the index's column list,
                ' the other the words placed between CREATE and INDEX.
                Dim indexes As New Dictionary(Of String, List(Of String))
                Dim indexUniqueness As New Dictionary(Of String, String)
                Using getIndexesCmd As New UniCommand(getIndexesQuery, conn)
                    getIndexesCmd.Parameters.Add("@TableName", tableName)
                    getIndexesCmd.Parameters.Add("@SchemaName", schemaName)

                    ' The query drops the primary key index, already emitted as a constraint, and
                    ' INCLUDE columns, which therefore do not appear in the output. Rows are
                    ' sorted by index name and then column position, so each index's columns
                    ' arrive together and in key order.
                    Using reader = getIndexesCmd.ExecuteReader()
                        Dim indexName As String
                        Dim columnName As String
                        Dim isDescending As Boolean

                        While reader.Read()
                            indexName = reader("IndexName").ToString()
                            columnName = $"[{reader("ColumnName")}]"
                            ' A descending key column is written with DESC, for example
                            ' "[CreatedAt] DESC".
                            isDescending = CBool(reader("is_descending_key"))
                            If isDescending Then columnName &= " DESC"

                            If Not indexes.ContainsKey(indexName) Then
                                indexes(indexName) = New List(Of String)
                                ' Uniqueness is recorded from the first row of each index, since
                                ' every row of one index carries the same flag. Every index here
                                ' is written NONCLUSTERED, and unique constraints come out as
                                ' CREATE UNIQUE NONCLUSTERED INDEX statements.
                                indexUniqueness(indexName) = If(CBool(reader("is_unique")), "UNIQUE NONCLUSTERED", "NONCLUSTERED")
                            End If

                            indexes(indexName).Add(columnName)
                        End While
                    End Using
                End Using

                ' Add indexes to create statement
                For Each index In indexes
                    Dim indexNameLocal As String = index.Key
                    Dim indexColumns As String = String.Join(", ", index.Value)
                    Dim uniquenessLocal As String = indexUniqueness(indexNameLocal)
                    ' Example line: CREATE UNIQUE NONCLUSTERED INDEX [IX_Email] ON [dbo].[Users]
                    ' ([Email]);
                    sb.AppendLine($"CREATE {uniquenessLocal} INDEX [{indexNameLocal}] ON [{schemaName}].[{tableName}] ({indexColumns});")
                Next
                conn.Close()
            End Using

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads MySQL's information_schema in four steps: table comment, columns, primary key, then
    ''' the other indexes. Unlike the SQL Server builder, it takes column types verbatim from
    ''' COLUMN_TYPE and folds the primary key into the column list. The CREATE TABLE line names only
    ''' the table, not the schema.
    ''' </summary>
    Private Function MySQL(tableName As String, schemaName As String) As String

        Try
            If String.IsNullOrEmpty(schemaName) Then
                ' Every query below filters on table_schema, so an empty schema is replaced,
                ' before any query runs, by the value ConnectionStringInstance returns for the
                ' connection string.
                schemaName = ConnectionStringInstance(ConnectionString)
            End If
            Dim sb As New StringBuilder()
            ' Connect to the database
            Using conn As New UniConnection(ConnectionString)
                conn.Open()

                ' Get table comment
                Dim tableComment As String = Nothing
                ' TABLE_COMMENT is an empty string for tables without a comment, hence the test
                ' for empty as well as for Nothing.
                Using getTableCommentCmd As New UniCommand("SELECT TABLE_COMMENT FROM information_schema.tables WHERE table_schema = @schema AND table_name = @table", conn)
                    getTableCommentCmd.Parameters.Add("@schema", schemaName)
                    getTableCommentCmd.Parameters.Add("@table", tableName)
                    Dim result = getTableCommentCmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.ToString()) Then
                        tableComment = result.ToString()
                        ' Add the table comment before the CREATE TABLE statement
                        sb.AppendLine($"-- {tableComment}")
                    End If
                End Using

                ' Get columns
                Dim columns As New List(Of String)
                Dim primaryKeyColumns As New List(Of String)
                Using getColumnsCmd As New UniCommand("SELECT COLUMN_NAME, COLUMN_TYPE, IS_NULLABLE, COLUMN_DEFAULT, EXTRA FROM information_schema.columns WHERE table_schema = @schema AND table_name = @table ORDER BY ORDINAL_POSITION", conn)
                    getColumnsCmd.Parameters.Add("@schema", schemaName)
                    getColumnsCmd.Parameters.Add("@table", tableName)
                    Using reader = getColumnsCmd.ExecuteReader()
                        While reader.Read()
                            Dim columnALine As New StringBuilder()
                            ' COLUMN_TYPE already holds the full type with length, precision and
                            ' modifiers, such as "varchar(50)" or "int(10) unsigned", so sizes
                            ' need no rebuilding as in the SQL Server builder.
                            columnALine.Append($"`{reader("COLUMN_NAME")}` {reader("COLUMN_TYPE")}")
                            ' Only the auto_increment flag is carried over from EXTRA; any other
                            ' text in that column is not written.
                            If reader("EXTRA").ToString().Contains("auto_increment") Then
                                columnALine.Append(" AUTO_INCREMENT")
                            End If
                            ' MariaDB reports a column without a default as the text NULL.
                            If Not reader("COLUMN_DEFAULT") Is DBNull.Value AndAlso reader("COLUMN_DEFAULT").ToString() <> "NULL" Then
                                ' Every default is written as a quoted string literal with single
                                ' quotes doubled. For example, a default of 0 becomes DEFAULT '0',
                                ' and it's becomes DEFAULT 'it''s'. MariaDB reports a string default
                                ' as such a literal already, and it is taken as it is.
                                Dim strDefault As String = reader("COLUMN_DEFAULT").ToString()
                                ' The Length test stops a default made of one single quote from
                                ' counting as a quoted literal: "'" fails it and becomes DEFAULT
                                ' ''''.
                                columnALine.Append(If(strDefault.Length > 1 AndAlso strDefault.StartsWith("'") AndAlso strDefault.EndsWith("'"), $" DEFAULT {strDefault}", $" DEFAULT '{strDefault.Replace("'", "''")}'"))
                            End If
                            ' IS_NULLABLE holds YES or NO; only NO adds NOT NULL, and nullable
                            ' columns get no keyword.
                            columnALine.Append(If(reader("IS_NULLABLE").ToString() = "YES", "", " NOT NULL"))
                            columns.Add(columnALine.ToString())
                        End While
                    End Using
                End Using

                ' Get primary key
                Using getPrimaryKeyCmd As New UniCommand("SELECT COLUMN_NAME FROM information_schema.key_column_usage WHERE table_schema = @schema AND table_name = @table AND constraint_name = 'PRIMARY' ORDER BY ORDINAL_POSITION", conn)
                    getPrimaryKeyCmd.Parameters.Add("@schema", schemaName)
                    getPrimaryKeyCmd.Parameters.Add("@table", tableName)
                    ' MySQL always names the primary key constraint PRIMARY, which the filter
                    ' relies on; rows are read in key order.
                    Using reader = getPrimaryKeyCmd.ExecuteReader()
                        While reader.Read()
                            primaryKeyColumns.Add($"`{reader("COLUMN_NAME")}`")
                        End While
                    End Using
                End Using
                If primaryKeyColumns.Count > 0 Then
                    ' Added as the last entry of the column list, so the join below puts a comma
                    ' before it.
                    columns.Add($"PRIMARY KEY ({String.Join(", ", primaryKeyColumns)})")
                End If

                sb.AppendLine($"CREATE TABLE `{tableName}` (")
                sb.AppendLine($"  {String.Join("," & Environment.NewLine & "  ", columns)}")
                ' ENGINE=InnoDB is written whatever engine the source table uses, and no charset
                ' or collation is carried over.
                sb.AppendLine(") ENGINE=InnoDB;")

                ' Get indexes
                Using getIndexesCmd As New UniCommand("SELECT DISTINCT INDEX_NAME, NON_UNIQUE, GROUP_CONCAT(COLUMN_NAME ORDER BY SEQ_IN_INDEX) AS COLUMNS FROM information_schema.statistics WHERE table_schema = @schema AND table_name = @table AND INDEX_NAME <> 'PRIMARY' GROUP BY INDEX_NAME, NON_UNIQUE", conn)
                    getIndexesCmd.Parameters.Add("@schema", schemaName)
                    getIndexesCmd.Parameters.Add("@table", tableName)
                    ' Grouping by index, with GROUP_CONCAT ordered by SEQ_IN_INDEX, gives one row
                    ' per index with its columns in a comma-separated string such as
                    ' "last_name,first_name".
                    Using reader = getIndexesCmd.ExecuteReader()
                        While reader.Read()
                            Dim indexName = reader("INDEX_NAME").ToString()
                            ' NON_UNIQUE is 0 for unique indexes.
                            Dim isUnique = reader("NON_UNIQUE").ToString() = "0"
                            Dim columns2 = reader("COLUMNS").ToString()
                            ' A non-unique index leaves an empty word here, so the line reads
                            ' "CREATE  INDEX" with two spaces, which MySQL accepts.
                            Dim uniqueness = If(isUnique, "UNIQUE", "")

                            ' The concatenated names are split on commas, trimmed and
                            ' backtick-quoted, so "a,b" becomes "`a`, `b`".
                            sb.AppendLine($"CREATE {uniqueness} INDEX `{indexName}` ON `{tableName}` ({String.Join(", ", columns2.Split(","c).Select(Function(c) $"`{c.Trim()}`"))});")
                        End While
                    End Using
                End Using

                conn.Close()
            End Using

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds PostgreSQL DDL from pg_catalog and information_schema in four steps on one
    ''' connection: table comment, columns, primary key, indexes. The output is an optional comment,
    ''' a schema-qualified CREATE TABLE with the key folded into the column list, and one CREATE
    ''' INDEX per non-primary index.
    ''' </summary>
    Private Function PostgreSQL(tableName As String, schemaName As String) As String

        Try
            Dim sb As New StringBuilder()

            ' Connect to the database
            Using conn As New UniConnection(ConnectionString)
                conn.Open()

                ' Get table comment
                Dim tableComment As String = Nothing
                ' relkind 'r' limits the match to ordinary tables, and objsubid 0 picks the
                ' comment on the table rather than on a column. The LEFT JOIN still returns a row
                ' for a table without a comment; its NULL becomes "" and is skipped.
                Using getTableCommentCmd As New UniCommand(
                "SELECT d.description " &
                "FROM pg_class c " &
                "JOIN pg_namespace n ON n.oid = c.relnamespace " &
                "LEFT JOIN pg_description d ON d.objoid = c.oid AND d.objsubid = 0 " &
                "WHERE c.relkind = 'r' AND c.relname = @table AND n.nspname = @schema", conn)
                    getTableCommentCmd.Parameters.Add("@table", tableName)
                    getTableCommentCmd.Parameters.Add("@schema", schemaName)
                    Dim result = getTableCommentCmd.ExecuteScalar()
                    If result IsNot Nothing Then
                        tableComment = result.ToString()
                        If Not String.IsNullOrEmpty(tableComment) Then
                            sb.AppendLine($"-- {tableComment}")
                        End If
                    End If
                End Using

                ' Get columns
                Dim columns As New List(Of String)
                Using getColumnsCmd As New UniCommand(
                "SELECT column_name, data_type, is_nullable, column_default, character_maximum_length " &
                "FROM information_schema.columns " &
                "WHERE table_schema = @schema AND table_name = @table " &
                "ORDER BY ordinal_position", conn)
                    getColumnsCmd.Parameters.Add("@schema", schemaName)
                    getColumnsCmd.Parameters.Add("@table", tableName)

                    Using reader = getColumnsCmd.ExecuteReader()
                        While reader.Read()
                            Dim columnALine As New StringBuilder()
                            Dim columnName As String = reader("column_name").ToString()
                            ' data_type gives generic names such as "integer" or "character
                            ' varying". Only character varying gets a length below; precision and
                            ' scale are not read, so a numeric(10,2) column is written as plain
                            ' numeric.
                            Dim dataType As String = reader("data_type").ToString()
                            Dim isNullable As String = reader("is_nullable").ToString()
                            ' column_default is the stored expression text, written verbatim; for
                            ' a serial column it is a nextval call that names the sequence, so the
                            ' output refers to that sequence.
                            Dim defaultValue As String = If(reader("column_default") Is DBNull.Value, Nothing, reader("column_default").ToString())
                            Dim maxLength As Object = If(reader("character_maximum_length") Is DBNull.Value, Nothing, reader("character_maximum_length"))

                            columnALine.Append($"""{columnName}"" {dataType}")

                            ' character_maximum_length is NULL for varchar without a limit, and
                            ' such a column then gets no size suffix.
                            If dataType = "character varying" AndAlso maxLength IsNot Nothing Then
                                columnALine.Append($"({maxLength})")
                            End If

                            If Not String.IsNullOrEmpty(defaultValue) Then
                                columnALine.Append($" DEFAULT {defaultValue}")
                            End If

                            If isNullable = "NO" Then
                                columnALine.Append(" NOT NULL")
                            End If

                            columns.Add(columnALine.ToString())
                        End While
                    End Using
                End Using

                ' Get primary key
                Dim primaryKeyColumns As New List(Of String)
                ' Key columns are matched with attnum = ANY(indkey). There is no ORDER BY, so for
                ' a composite key the column order is whatever the server returns.
                Using getPrimaryKeyCmd As New UniCommand(
                "SELECT a.attname " &
                "FROM pg_index i " &
                "JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey) " &
                "JOIN pg_class c ON c.oid = i.indrelid " &
                "JOIN pg_namespace n ON n.oid = c.relnamespace " &
                "WHERE i.indisprimary AND c.relname = @table AND n.nspname = @schema", conn)
                    getPrimaryKeyCmd.Parameters.Add("@table", tableName)
                    getPrimaryKeyCmd.Parameters.Add("@schema", schemaName)

                    Using reader = getPrimaryKeyCmd.ExecuteReader()
                        While reader.Read()
                            primaryKeyColumns.Add($"""{reader("attname")}""")
                        End While
                    End Using
                End Using

                ' Add primary key constraint if it exists
                If primaryKeyColumns.Count > 0 Then
                    ' Appended as the last list entry, so the join supplies the comma before it.
                    columns.Add($"PRIMARY KEY ({String.Join(", ", primaryKeyColumns)})")
                End If

                ' Start CREATE TABLE statement
                sb.AppendLine($"CREATE TABLE ""{schemaName}"".""{tableName}"" (")
                sb.AppendLine($"    {String.Join($",{Environment.NewLine}    ", columns)}")
                sb.AppendLine(");")

                ' Get indexes
                Using getIndexesCmd As New UniCommand(
                "SELECT " &
                "i.relname AS index_name," &
                "ix.indisunique," &
                "a.attname AS column_name " &
                "FROM pg_class t " &
                "JOIN pg_index ix ON t.oid = ix.indrelid " &
                "JOIN pg_class i ON i.oid = ix.indexrelid " &
                "JOIN pg_attribute a ON a.attrelid = t.oid AND a.attnum = ANY(ix.indkey) " &
                "JOIN pg_namespace n ON n.oid = t.relnamespace " &
                "WHERE t.relname = @table AND n.nspname = @schema AND NOT ix.indisprimary " &
                "ORDER BY i.relname, array_position(ix.indkey::int2[], a.attnum)", conn)
                    ' Primary key indexes are excluded because the key is already in the table
                    ' statement. array_position on indkey, cast to int2[], orders each index's
                    ' columns by their position in the key.
                    getIndexesCmd.Parameters.Add("@table", tableName)
                    getIndexesCmd.Parameters.Add("@schema", schemaName)

                    ' Keyed by index name; the tuple pairs the uniqueness flag with the column
                    ' list gathered across that index's rows.
                    Dim indexes As New Dictionary(Of String, (isUnique As Boolean, Columns As List(Of String)))

                    Using reader = getIndexesCmd.ExecuteReader()
                        While reader.Read()
                            Dim indexName As String = reader("index_name").ToString()
                            Dim isUnique As Boolean = CBool(reader("indisunique"))
                            Dim columnName = $"""{reader("column_name")}"""

                            If Not indexes.ContainsKey(indexName) Then
                                ' The first row of an index fixes its uniqueness; later rows only
                                ' add columns.
                                indexes(indexName) = (isUnique, New List(Of String))
                            End If

                            indexes(indexName).Columns.Add(columnName)
                        End While
                    End Using

                    ' Add indexes to the create statement
                    For Each kvp In indexes
                        Dim uniqueLine As String = "CREATE "
                        If kvp.Value.isUnique Then uniqueLine &= "UNIQUE "
                        ' Example: CREATE UNIQUE INDEX "ux_email" ON "public"."users" ("email");
                        uniqueLine &= $"INDEX ""{kvp.Key}"" ON ""{schemaName}"".""{tableName}"" ({String.Join(", ", kvp.Value.Columns)});"
                        sb.AppendLine(uniqueLine)
                    Next
                End Using

                conn.Close()
            End Using

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds Oracle DDL from the ALL_* data dictionary views in four steps: table comment,
    ''' columns, primary key, indexes. Every lookup upper-cases the table and owner names before
    ''' binding them. The primary key becomes a named constraint at the end of the column list.
    ''' </summary>
    Private Function Oracle(tableName As String, schemaName As String) As String

        Try
            Dim sb As New StringBuilder()

            Using conn As New UniConnection(ConnectionString)
                conn.Open()

                ' Get table comment
                Dim tableComment As String = Nothing
                Using getTableCommentCmd As New UniCommand(
                "SELECT COMMENTS FROM ALL_TAB_COMMENTS WHERE TABLE_NAME = :table AND OWNER = :schema AND TABLE_TYPE = 'TABLE'", conn)
                    ' Oracle stores unquoted names in upper case, so "orders" is looked up as
                    ' ORDERS; a table created with a quoted mixed-case name will not match. The
                    ' binds use Oracle's colon prefix.
                    getTableCommentCmd.Parameters.Add(":table", tableName.ToUpperInvariant())
                    getTableCommentCmd.Parameters.Add(":schema", schemaName.ToUpperInvariant())
                    Dim result = getTableCommentCmd.ExecuteScalar()
                    If result IsNot Nothing Then
                        tableComment = result.ToString()
                        If Not String.IsNullOrEmpty(tableComment) Then
                            sb.AppendLine($"-- {tableComment}")
                        End If
                    End If
                End Using

                ' Get columns
                Dim columns As New List(Of String)
                Using getColumnsCmd As New UniCommand(
                "SELECT COLUMN_NAME, DATA_TYPE, DATA_LENGTH, DATA_PRECISION, DATA_SCALE, NULLABLE, DATA_DEFAULT " &
                "FROM ALL_TAB_COLUMNS " &
                "WHERE TABLE_NAME = :table AND OWNER = :schema " &
                "ORDER BY COLUMN_ID", conn)
                    getColumnsCmd.Parameters.Add(":table", tableName.ToUpperInvariant())
                    getColumnsCmd.Parameters.Add(":schema", schemaName.ToUpperInvariant())

                    Using reader = getColumnsCmd.ExecuteReader()
                        While reader.Read()
                            Dim columnALine As New StringBuilder()
                            Dim columnName As String = reader("COLUMN_NAME").ToString()
                            Dim dataType As String = reader("DATA_TYPE").ToString()
                            ' DATA_LENGTH is used directly for VARCHAR2 and CHAR, for example
                            ' VARCHAR2(100).
                            Dim dataLength As Integer = If(reader("DATA_LENGTH") Is DBNull.Value, 0, Convert.ToInt32(reader("DATA_LENGTH")))
                            ' DATA_PRECISION is NULL for a NUMBER declared without precision,
                            ' which is then written as bare NUMBER; precision 10 with scale 0
                            ' gives NUMBER(10,0).
                            Dim precision As Integer? = If(reader("DATA_PRECISION") Is DBNull.Value, CType(Nothing, Integer?), Convert.ToInt32(reader("DATA_PRECISION")))
                            Dim scale As Integer? = If(reader("DATA_SCALE") Is DBNull.Value, CType(Nothing, Integer?), Convert.ToInt32(reader("DATA_SCALE")))
                            Dim isNullable As Boolean = reader("NULLABLE").ToString() = "Y"
                            ' DATA_DEFAULT holds the default as text; it is trimmed so that
                            ' whitespace stored around it does not reach the output.
                            Dim defaultValue As String = If(reader("DATA_DEFAULT") Is DBNull.Value, Nothing, reader("DATA_DEFAULT").ToString().Trim())

                            columnALine.Append($"""{columnName}"" {dataType}")

                            ' Other types, such as DATE, NVARCHAR2 or TIMESTAMP(6), are written as
                            ' DATA_TYPE reports them, with no size added.
                            If dataType = "VARCHAR2" OrElse dataType = "CHAR" Then
                                columnALine.Append($"({dataLength})")
                            ElseIf dataType = "NUMBER" AndAlso precision.HasValue Then
                                columnALine.Append($"({precision.Value}")
                                If scale.HasValue Then
                                    columnALine.Append($",{scale.Value}")
                                End If
                                columnALine.Append(")")
                            End If

                            If Not String.IsNullOrEmpty(defaultValue) Then
                                columnALine.Append($" DEFAULT {defaultValue}")
                            End If

                            If Not isNullable Then
                                columnALine.Append(" NOT NULL")
                            End If

                            columns.Add(columnALine.ToString())
                        End While
                    End Using
                End Using

                ' Get primary key
                Dim primaryKeyColumns As New List(Of String)
                Using getPrimaryKeyCmd As New UniCommand(
                "SELECT cols.COLUMN_NAME " &
                "FROM ALL_CONSTRAINTS cons " &
                "JOIN ALL_CONS_COLUMNS cols ON cons.CONSTRAINT_NAME = cols.CONSTRAINT_NAME AND cons.OWNER = cols.OWNER " &
                "WHERE cons.CONSTRAINT_TYPE = 'P' AND cons.TABLE_NAME = :table AND cons.OWNER = :schema " &
                "ORDER BY cols.POSITION", conn)
                    getPrimaryKeyCmd.Parameters.Add(":table", tableName.ToUpperInvariant())
                    getPrimaryKeyCmd.Parameters.Add(":schema", schemaName.ToUpperInvariant())

                    Using reader = getPrimaryKeyCmd.ExecuteReader()
                        While reader.Read()
                            primaryKeyColumns.Add($"""{reader("COLUMN_NAME")}""")
                        End While
                    End Using
                End Using

                If primaryKeyColumns.Count > 0 Then
                    ' The constraint name is built from the table name rather than read from the
                    ' catalog: a table passed as "orders" gets "PK_ORDERS".
                    columns.Add($"CONSTRAINT ""PK_{tableName.ToUpper()}"" PRIMARY KEY ({String.Join(", ", primaryKeyColumns)})")
                End If

                ' The header quotes schema and table exactly as passed, not in the upper case used
                ' for the lookups.
                sb.AppendLine($"CREATE TABLE ""{schemaName}"".""{tableName}"" (")
                sb.AppendLine($"    {String.Join($",{Environment.NewLine}    ", columns)}")
                sb.AppendLine(");")

                ' Get indexes
                Using getIndexesCmd As New UniCommand(
            "
            SELECT ind.INDEX_NAME, ind.UNIQUENESS, col.COLUMN_NAME
            FROM ALL_INDEXES ind
            JOIN ALL_IND_COLUMNS col ON ind.INDEX_NAME = col.INDEX_NAME AND ind.TABLE_OWNER = col.TABLE_OWNER
            WHERE ind.TABLE_NAME = :table AND ind.TABLE_OWNER = :schema AND ind.INDEX_TYPE != 'LOB'
            AND ind.GENERATED != 'Y' AND NOT EXISTS (
                SELECT 1 FROM ALL_CONSTRAINTS c
                WHERE c.CONSTRAINT_TYPE = 'P' AND c.INDEX_NAME = ind.INDEX_NAME AND c.OWNER = ind.OWNER
            )
            ORDER BY ind.INDEX_NAME, col.COLUMN_POSITION", conn)
                    ' The query skips LOB indexes, indexes whose names the system generated, and
                    ' any index that backs a primary key constraint. Rows come sorted by index
                    ' name and column position, so each index's columns arrive together and in
                    ' order.
                    getIndexesCmd.Parameters.Add(":table", tableName.ToUpperInvariant())
                    getIndexesCmd.Parameters.Add(":schema", schemaName.ToUpperInvariant())
                    Dim indexes As New Dictionary(Of String, (isUnique As Boolean, Columns As List(Of String)))

                    Using reader = getIndexesCmd.ExecuteReader()
                        While reader.Read()
                            Dim indexName As String = reader("INDEX_NAME").ToString()
                            ' UNIQUENESS is either UNIQUE or NONUNIQUE.
                            Dim isUnique As Boolean = reader("UNIQUENESS").ToString() = "UNIQUE"
                            Dim columnName As String = $"""{reader("COLUMN_NAME").ToString()}"""

                            If Not indexes.ContainsKey(indexName) Then
                                indexes(indexName) = (isUnique, New List(Of String))
                            End If

                            indexes(indexName).Columns.Add(columnName)
                        End While
                    End Using

                    For Each kvp In indexes
                        ' Example: CREATE UNIQUE INDEX "IX_EMAIL" ON "hr"."employees" ("EMAIL");
                        Dim uniqueLine As String = If(kvp.Value.isUnique, "UNIQUE ", "")
                        sb.AppendLine($"CREATE {uniqueLine}INDEX ""{kvp.Key}"" ON ""{schemaName}"".""{tableName}"" ({String.Join(", ", kvp.Value.Columns)});")
                    Next
                End Using

                conn.Close()
            End Using

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Maps a DataTable's columns to a SQLite CREATE TABLE without touching a database. An
    ''' auto-increment column is declared inline as the primary key; no other key or index is
    ''' produced, and the DataTable's constraints are not read.
    ''' </summary>
    Private Function FromDataTableSQLite(Table As DataTable) As String
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine($"CREATE TABLE [{Table.TableName}] (")

            ' Handle columns
            For i As Integer = 0 To Table.Columns.Count - 1
                Dim col As DataColumn = Table.Columns(i)
                ' Length 0 is passed to GetSQLType because its SQLite branch ignores length.
                Dim columnDef As New StringBuilder()

                ' Column name and data type
                columnDef.Append($"[{col.ColumnName}] {GetSQLType(col.DataType, 0)}")

                ' Handle auto-increment and primary key constraints
                If col.AutoIncrement Then
                    ' SQLite accepts AUTOINCREMENT only on an INTEGER PRIMARY KEY, so the column's
                    ' type must map to INTEGER (Int16, Int32 or Int64). NOT NULL and DEFAULT are
                    ' not written for it.
                    columnDef.Append(" PRIMARY KEY AUTOINCREMENT")
                Else
                    ' Add NOT NULL if the column doesn't allow null values
                    If Not col.AllowDBNull Then
                        columnDef.Append(" NOT NULL")
                    End If

                    ' Add DEFAULT constraint if defined
                    If Not String.IsNullOrEmpty(col.DefaultValue?.ToString()) Then
                        ' A DataColumn with no default holds DBNull.Value, whose ToString is "",
                        ' so the test skips it; a default of empty string is skipped as well.
                        columnDef.Append($" DEFAULT {FormatDefaultValue(col.DefaultValue)}")
                    End If
                End If

                ' Add column definition with indentation
                sb.Append($"  {columnDef.ToString()}")

                ' Add a comma and newline unless it's the last column
                If i < Table.Columns.Count - 1 Then
                    ' Commas follow every column but the last, so the closing line comes after a
                    ' bare definition.
                    sb.AppendLine(",")
                Else
                    sb.AppendLine() ' Add newline after the last column definition for a cleaner structure
                End If
            Next

            ' A table with no columns yields the opening line followed directly by ");".
            sb.Append(");")

            Return sb.ToString()
        Catch ex As Exception
            ' Ignore the error
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Maps a DataTable to SQL Server DDL. Columns without AutoIncrement get an explicit NULL or
    ''' NOT NULL; an AutoIncrement column becomes IDENTITY(1,1) NOT NULL and the table's primary
    ''' key.
    ''' </summary>
    Private Function FromDataTableSQLServer(table As DataTable) As String
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine($"CREATE TABLE [{table.TableName}] (")

            ' Track the auto-increment column for primary key assignment
            Dim autoIncColumn As String = Nothing

            ' Handle columns
            For i = 0 To table.Columns.Count - 1
                Dim col As DataColumn = table.Columns(i)
                ' col.MaxLength is -1 on a DataColumn whose length was never set, which GetSQLType
                ' turns into NVARCHAR(MAX); a set length of 50 gives NVARCHAR(50).
                Dim columnDef As New StringBuilder()

                ' Column name and data type
                columnDef.Append($"[{col.ColumnName}] {GetSQLType(col.DataType, col.MaxLength)}")

                ' Handle IDENTITY for auto-increment columns
                If col.AutoIncrement Then
                    columnDef.Append(" IDENTITY(1,1)")
                    ' If several columns are AutoIncrement, each one overwrites this, so only the
                    ' last becomes the key.
                    autoIncColumn = col.ColumnName ' Track the auto-increment column
                End If

                ' Handle nullable and NOT NULL constraints; the auto-increment column becomes the
                ' primary key, which cannot be NULL
                If Not col.AllowDBNull OrElse col.AutoIncrement Then
                    columnDef.Append(" NOT NULL")
                Else
                    columnDef.Append(" NULL")
                End If

                ' DEFAULT constraint if defined (skip for auto-increment columns)
                If Not col.AutoIncrement AndAlso col.DefaultValue IsNot DBNull.Value AndAlso col.DefaultValue IsNot Nothing Then
                    ' For this dialect, FormatDefaultValue quotes strings as N'...' and writes
                    ' booleans as 1 or 0.
                    columnDef.Append($" DEFAULT {FormatDefaultValue(col.DefaultValue)}")
                End If

                ' Add column definition with indentation
                sb.Append($"  {columnDef.ToString()}")

                ' Add a comma and newline unless it's the last column
                If i < table.Columns.Count - 1 Then
                    sb.AppendLine(",")
                Else
                    sb.AppendLine() ' Add newline after the last column definition for a cleaner structure
                End If
            Next

            ' Add primary key definition if there is an auto-increment column
            If Not String.IsNullOrEmpty(autoIncColumn) Then
                ' The last column line ended without a comma, so this line starts with one; a
                ' table named Orders with key Id gives ",  CONSTRAINT [PK_Orders] PRIMARY KEY
                ' ([Id])".
                sb.AppendLine($",  CONSTRAINT [PK_{table.TableName}] PRIMARY KEY ([{autoIncColumn}])")
            End If

            sb.Append(");")

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Applies the same column rules as the SQL Server builder in MySQL syntax: AUTO_INCREMENT
    ''' instead of IDENTITY, backtick quoting, and a fixed InnoDB engine with the utf8mb4 charset.
    ''' </summary>
    Private Function FromDataTableMySQL(table As DataTable) As String
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine($"CREATE TABLE `{table.TableName}` (")

            ' Track the auto-increment column for primary key assignment
            Dim autoIncColumn As String = Nothing

            ' Handle columns
            For i = 0 To table.Columns.Count - 1
                Dim col As DataColumn = table.Columns(i)
                ' The two-space indent is part of columnDef here, so each line is appended whole
                ' below.
                Dim columnDef As New StringBuilder()

                ' Column name and data type
                columnDef.Append($"  `{col.ColumnName}` {GetSQLType(col.DataType, col.MaxLength)}")

                ' Handle AUTO_INCREMENT for MySQL
                If col.AutoIncrement Then
                    columnDef.Append(" AUTO_INCREMENT")
                    autoIncColumn = col.ColumnName ' Track the auto-increment column
                End If

                ' Handle nullable and NOT NULL constraints; the auto-increment column becomes the
                ' primary key, which cannot be NULL
                If Not col.AllowDBNull OrElse col.AutoIncrement Then
                    columnDef.Append(" NOT NULL")
                Else
                    columnDef.Append(" NULL")
                End If

                ' DEFAULT constraint if defined (skip for auto-increment columns)
                If Not col.AutoIncrement AndAlso col.DefaultValue IsNot DBNull.Value AndAlso col.DefaultValue IsNot Nothing Then
                    columnDef.Append($" DEFAULT {FormatDefaultValue(col.DefaultValue)}")
                End If

                ' Add a comma unless it's the last line
                If i < table.Columns.Count - 1 OrElse Not String.IsNullOrEmpty(autoIncColumn) Then
                    ' By the time the last column is reached, autoIncColumn reflects every column,
                    ' so the final line gets a comma exactly when a PRIMARY KEY line will follow.
                    columnDef.Append(",")
                End If

                sb.AppendLine(columnDef.ToString())
            Next

            ' Add primary key definition if there is an auto-increment column
            If Not String.IsNullOrEmpty(autoIncColumn) Then
                ' Only the auto-increment column becomes the key; with several, the last one read
                ' is used.
                sb.AppendLine($"  PRIMARY KEY (`{autoIncColumn}`)")
            End If

            sb.Append(") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;")

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Maps a DataTable to PostgreSQL DDL. An AutoIncrement column is expressed through its SERIAL
    ''' or BIGSERIAL type rather than a default clause, and it becomes the primary key.
    ''' </summary>
    Public Function FromDataTablePostgreSQL(table As DataTable) As String
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine($"CREATE TABLE ""{table.TableName}"" (")

            ' Track the auto-increment (SERIAL) column for primary key assignment
            Dim autoIncColumn As String = Nothing

            ' Handle columns
            For i = 0 To table.Columns.Count - 1
                Dim col As DataColumn = table.Columns(i)
                Dim columnDef As New StringBuilder()

                ' Determine the SQL type based on column properties
                Dim isSerial As Boolean = col.AutoIncrement
                ' isSerial makes GetSQLType return BIGSERIAL for Int64 and SERIAL for any other
                ' type. Length 0 is passed because strings always map to TEXT here.
                Dim sqlType As String = GetSQLType(col.DataType, 0, isSerial)

                columnDef.Append($"  ""{col.ColumnName}"" {sqlType}")

                ' Handle NOT NULL and default values for non-SERIAL columns
                If Not isSerial Then
                    ' SERIAL already implies NOT NULL and a sequence default, so neither is
                    ' written for such a column.
                    If Not col.AllowDBNull Then
                        columnDef.Append(" NOT NULL")
                    End If

                    ' Unlike the SQLite builder, this one keeps a default of empty string and
                    ' writes it as ''.
                    If col.DefaultValue IsNot Nothing AndAlso col.DefaultValue IsNot DBNull.Value Then
                        columnDef.Append($" DEFAULT {FormatDefaultValue(col.DefaultValue)}")
                    End If
                Else
                    autoIncColumn = col.ColumnName ' Track the auto-increment column
                End If

                ' Add a comma as needed
                If i < table.Columns.Count - 1 OrElse Not String.IsNullOrEmpty(autoIncColumn) Then
                    ' Same comma rule as the MySQL builder: the last line gets a comma only when a
                    ' PRIMARY KEY line follows.
                    columnDef.Append(",")
                End If
                sb.AppendLine(columnDef.ToString())
            Next

            ' Add primary key definition if there is an auto-increment (SERIAL) column
            If Not String.IsNullOrEmpty(autoIncColumn) Then
                ' Example: a SERIAL column id gives PRIMARY KEY ("id").
                sb.AppendLine($"  PRIMARY KEY (""{autoIncColumn}"")")
            End If
            sb.Append(");")

            Return sb.ToString()
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Maps a .NET type to a column type for the current DBType. maxLength matters only for SQL
    ''' Server and MySQL strings, and isAutoIncrement only for PostgreSQL. Unlisted types fall back
    ''' to the dialect's text type, and dialects with no branch, such as Oracle, get "".
    ''' </summary>
    Private Function GetSQLType(type As Type, maxLength As Integer, Optional isAutoIncrement As Boolean = False) As String

        Select Case DBType
            Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                ' Select Case compares Type objects for equality, so only the exact types listed
                ' match; a type such as Byte or Guid falls to Case Else.
                Select Case type
                    Case GetType(Int16)
                        Return "SMALLINT"
                    Case GetType(Int32)
                        Return "INT"
                    Case GetType(Int64)
                        Return "BIGINT"
                    Case GetType(String)
                        ' A MaxLength of -1 or 0 means no limit and gives NVARCHAR(MAX); 50 gives
                        ' NVARCHAR(50).
                        If maxLength > 0 Then
                            Return $"NVARCHAR({maxLength})"
                        End If
                        Return "NVARCHAR(MAX)" ' Typically, NVARCHAR for strings
                    Case GetType(Boolean)
                        Return "BIT"
                    Case GetType(DateTime)
                        Return "DATETIME"
                    Case GetType(Decimal)
                        Return "DECIMAL(18,2)" ' Reasonable default precision and scale
                    Case GetType(Double)
                        Return "FLOAT"
                    Case GetType(Single)
                        Return "REAL"
                    Case GetType(Byte())
                        Return "VARBINARY(MAX)"
                    Case Else
                        Return "NVARCHAR(MAX)" ' Default to NVARCHAR(MAX) for unknown types
                End Select

            Case DatabaseType.SQLite
                ' Integer is Int32 in Visual Basic, so the first two tests match the same type;
                ' every integer width maps to INTEGER, which AUTOINCREMENT requires.
                If type Is GetType(Integer) OrElse type Is GetType(Int32) OrElse type Is GetType(Int64) OrElse type Is GetType(Int16) Then Return "INTEGER"
                If type Is GetType(Boolean) Then Return "BOOLEAN"
                ' Decimal also maps to REAL here.
                If type Is GetType(Double) OrElse type Is GetType(Single) OrElse type Is GetType(Decimal) Then Return "REAL"
                If type Is GetType(DateTime) Then Return "DATETIME"
                If type Is GetType(Byte()) Then Return "BLOB"
                Return "TEXT"

            Case DatabaseType.MySQL
                Select Case type
                    Case GetType(Int16)
                        Return "SMALLINT"
                    Case GetType(Int32)
                        Return "INT"
                    Case GetType(Int64)
                        Return "BIGINT"
                    Case GetType(String)
                        ' VARCHAR is used up to 65535: a length of 200 gives VARCHAR(200), while
                        ' 70000, 0 or -1 give TEXT.
                        If maxLength > 0 AndAlso maxLength <= 65535 Then
                            Return $"VARCHAR({maxLength})" ' Use VARCHAR with appropriate length
                        End If
                        Return "TEXT"
                    Case GetType(Boolean)
                        Return "TINYINT(1)" ' BOOLEAN equivalent in MySQL
                    Case GetType(DateTime)
                        Return "DATETIME"
                    Case GetType(Decimal)
                        Return "DECIMAL(18,2)"
                    Case GetType(Double)
                        Return "DOUBLE"
                    Case GetType(Single)
                        Return "FLOAT"
                    Case GetType(Byte())
                        Return "BLOB" ' Use BLOB for binary data
                    Case Else
                        Return "TEXT" ' Default to TEXT for unknown types
                End Select

            Case DatabaseType.PostgreSQL
                If isAutoIncrement Then
                    ' Int64 gives BIGSERIAL; every other type, String included, gives SERIAL.
                    If type Is GetType(Int64) Then Return "BIGSERIAL" Else Return "SERIAL"
                End If
                Select Case type
                    ' Short is Int16 in Visual Basic.
                    Case GetType(Short)
                        Return "SMALLINT" ' smallint is 2 bytes
                    Case GetType(Int32)
                        Return "INTEGER" ' integer is 4 bytes
                    Case GetType(Int64)
                        Return "BIGINT" ' BIGINT is 8 bytes, similar to Int64
                    Case GetType(String)
                        Return "TEXT" ' In PostgreSQL, TEXT is preferred over VARCHAR
                    Case GetType(Boolean)
                        Return "BOOLEAN"
                    Case GetType(DateTime)
                        Return "TIMESTAMP" ' timestamp without time zone
                    Case GetType(Decimal)
                        Return "DECIMAL(18,2)"
                    Case GetType(Double)
                        Return "DOUBLE PRECISION" ' Double precision floating point
                    Case GetType(Single)
                        Return "REAL"
                    Case GetType(Byte())
                        Return "BYTEA" ' Use BYTEA for binary data
                    Case Else
                        Return "TEXT" ' Default to TEXT for unknown types
                End Select

            Case Else
                ' Oracle and any other dialect get "", which leaves the column line with no type.
                Return ""

        End Select

    End Function

    ''' <summary>
    ''' Turns a DataColumn default into a SQL literal for the current DBType. Strings are
    ''' single-quoted with embedded quotes doubled, so a'b becomes 'a''b'. Booleans become 1/0 or
    ''' TRUE/FALSE, and DateTime values become quoted yyyy-MM-dd HH:mm:ss text without fractional
    ''' seconds. Anything else is written as its ToString text, unquoted.
    ''' </summary>
    Private Function FormatDefaultValue(value As Object) As String

        Dim sReturn As String

        Select Case DBType
            Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                If TypeOf value Is String Then
                    ' The N prefix makes the literal Unicode, matching the NVARCHAR types
                    ' GetSQLType uses for strings.
                    sReturn = $"N'{value.ToString().Replace("'", "''")}'"
                ElseIf TypeOf value Is Boolean Then
                    sReturn = If(CBool(value), "1", "0")  ' SQL Server uses 1 for true and 0 for false
                ElseIf TypeOf value Is DateTime Then
                    sReturn = $"'{CDate(value):yyyy-MM-dd HH:mm:ss}'"  ' Datetime in SQL Server format
                Else
                    sReturn = value.ToString()
                End If
            Case DatabaseType.MySQL, DatabaseType.SQLite
                ' SQLite shares the MySQL rules, and Char values are quoted like strings in this
                ' branch.
                If TypeOf value Is String OrElse TypeOf value Is Char Then
                    sReturn = $"'{value.ToString().Replace("'", "''")}'"
                ElseIf TypeOf value Is Boolean Then
                    sReturn = If(CBool(value), "1", "0")  ' 1 for true and 0 for false
                ElseIf TypeOf value Is DateTime Then
                    sReturn = $"'{CDate(value):yyyy-MM-dd HH:mm:ss}'"
                Else
                    sReturn = value.ToString()
                End If

            Case DatabaseType.PostgreSQL
                If TypeOf value Is String Then
                    sReturn = $"'{value.ToString().Replace("'", "''")}'"
                ElseIf TypeOf value Is Boolean Then
                    ' PostgreSQL boolean columns take TRUE and FALSE.
                    sReturn = If(CBool(value), "TRUE", "FALSE")  ' PostgreSQL boolean format
                ElseIf TypeOf value Is DateTime Then
                    sReturn = $"'{CDate(value):yyyy-MM-dd HH:mm:ss}'"
                Else
                    sReturn = value.ToString()
                End If

            Case Else
                ' Other dialects yield "", which would leave "DEFAULT" with nothing after it;
                ' CreateStatementFromDataTable calls builders only for the dialects handled above,
                ' so through it this branch is not reached.
                sReturn = ""

        End Select

        Return sReturn

    End Function


End Class
