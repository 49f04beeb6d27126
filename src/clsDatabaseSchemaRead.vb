' Reads database schema metadata through a UniConnection and caches it as clsDatabaseSchemaTable
' objects in SchemaTables. Provider must be set first, because its setter wipes the connection
' string. Setting ConnectionString then picks the provider-specific names of the metadata columns
' and loads the table list through GetTables. The default GetTable property finds a cached table
' by name and fills its columns through GetColumns on first use, and its indexes through
' GetIndexes when IncludeIndexes is on. Each loader opens its own connection, and errors become a
' zero result with the text kept in LastError instead of propagating.
Imports System.Data
Imports Devart.Data.Universal


Public Class clsDatabaseSchemaRead
	Private strConnectionString as string = ""
	Private ThisProvider as DatabaseType
	''' <summary>
	''' Metadata column names that ReadString looks up in the rows GetSchema returns. The
	''' ConnectionString setter overwrites them per provider. An empty name makes ReadString yield
	''' an empty string, so that field is skipped or left at its default.
	''' </summary>
	Private ColNameTableCatalog as string = "TABLE_CATALOG"
	Private ColNameTableSchema as string = "TABLE_SCHEMA"
	Private ColNameTableName as string = "TABLE_NAME"
	Private ColNameTableType as string = "TABLE_TYPE"
	Private ColNameColumnName as string = "Name"
	Private ColNameColumnType as string = "DataType"
	Private ColNameColumnLength as string = "Length"
	''' <summary>
	''' Stays empty until a provider mapping is chosen, so columns read before then get empty text
	''' for this field.
	''' </summary>
	Private ColNameColumnDefaultValue as string = ""
	Private ColNameColumnNullable as string = ""
	Private ColNameColumnPosition as string = ""
	Private ColNameColumnPrecision as string = ""
	Private ColNameColumnScale as string = ""
	Private ColNameIndexName as string = "Name"
	Private ColNameIndexUnique as string = "Unique"
	Private ColNameIndexColumnName as string = "Name"
	''' <summary>
	''' Counted alongside SchemaTables by GetTables, reset by Clear and exposed as TablesCount.
	''' </summary>
	Private intNumTables as integer
	Private strLastError as string = ""
	''' <summary>
	''' Only affects tables whose indexes GetTable has not yet loaded; changing it does not reload
	''' the cache.
	''' </summary>
	Private blnGetIndexes as Boolean
	Public Property SchemaTables As New List(Of clsDatabaseSchemaTable)
	
	Public Property IncludeIndexes as boolean
		get
			IncludeIndexes = blnGetIndexes
		End get
		Set(value As Boolean)
			blnGetIndexes = value
		End Set
	End Property
	


	Public ReadOnly Property TablesCount as Integer
		get
			TablesCount = intNumTables
		End Get
	End Property
    
	Public ReadOnly Property LastError() As String
		Get
			LastError = strLastError
		End get
	End Property
	
	Public Property Provider as DatabaseType
		Get 
			Provider = ThisProvider
		End Get
		Set(value as DatabaseType)
			' A new provider invalidates the column-name mapping, so the connection string is
			' dropped and the cache cleared. ConnectionString must be assigned again afterwards,
			' which is why Provider has to be set first. Assigning the same provider keeps
			' everything.
			if value <> ThisProvider
				ThisProvider = value
				strConnectionString = ""
				Clear()
			End if
		End Set
	End Property
	
	Public Property ConnectionString() As String
		Get
			ConnectionString = strConnectionString
		End get
		Set (ByVal cn As String)
			Dim me_type As DatabaseType
			me_type=Me.ThisProvider
			' Reassigning the same string does nothing, so it cannot be used to reload. Only a
			' different string clears the cache and rereads the tables.
			if cn <> strConnectionString then
				strConnectionString = cn
				Clear()
				' The mapping depends on the provider current at this moment. A provider with no
				' Case here keeps whatever names the fields already held.
				Select Case me_type
					Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
						ColNameTableCatalog = "TABLE_CATALOG"
						ColNameTableSchema = "TABLE_SCHEMA"
						ColNameTableName = "TABLE_NAME"
						ColNameTableType = "TABLE_TYPE"
						ColNameColumnName = "COLUMN_NAME"
						ColNameColumnType = "DATA_TYPE"
						ColNameColumnLength = "CHARACTER_MAXIMUM_LENGTH"
						ColNameColumnDefaultValue = "COLUMN_DEFAULT"
						ColNameColumnNullable = "IS_NULLABLE"
						ColNameColumnPosition = "ORDINAL_POSITION"
						ColNameColumnPrecision = "NUMERIC_PRECISION"
						ColNameColumnScale = "NUMERIC_SCALE"
						ColNameIndexName = "index_name"
						ColNameIndexColumnName = "column_name"
						ColNameIndexUnique = "Unique"
					Case DatabaseType.MySQL, DatabaseType.Oracle
						ColNameTableType = "Type"
						ColNameTableCatalog = "Database"
						ColNameTableName = "Name"
						' These providers' table rows carry no schema column, so GetTables leaves
						' each table's Schema at its default.
						ColNameTableSchema = ""
						ColNameColumnName = "Name"
						ColNameColumnType = "DataType"
						ColNameColumnLength = "Length"
						ColNameColumnDefaultValue = "DefaultValue"
						ColNameColumnNullable = "Nullable"
						ColNameColumnPosition = "Position"
						ColNameColumnPrecision = "Precision"
						ColNameColumnScale = "Scale"
						ColNameIndexName = "Index"
						ColNameIndexUnique = "IsUnique"
						ColNameIndexColumnName = "Name"
					Case DatabaseType.SQLite
						ColNameTableType = "Type"
						ColNameTableCatalog = "Catalog"
						ColNameTableName = "Name"
						ColNameTableSchema = ""
						ColNameColumnName = "Name"
						ColNameColumnType = "TypeName"
						ColNameColumnLength = "CharacterMaximumLength"
						ColNameColumnDefaultValue = "DefaultValue"
						ColNameColumnNullable = "Nullable"
						ColNameColumnPosition = "Position"
						ColNameColumnPrecision = "NumericPrecision"
						ColNameColumnScale = "NumericScale"
						ColNameIndexName = "Name"
						ColNameIndexUnique = "Unique"
						ColNameIndexColumnName = "Name"
					Case DatabaseType.PostgreSQL
						ColNameTableType = "tabletype"
						ColNameTableSchema = "schema"
						ColNameTableName = "name"
						ColNameTableCatalog = "database"
						ColNameColumnName = "name"
						ColNameColumnType = "typename"
						ColNameColumnLength = "length"
						ColNameColumnDefaultValue = "defaultvalue"
						ColNameColumnNullable = "nullable"
						ColNameColumnPosition = "position"
						ColNameColumnPrecision = "precision"
						ColNameColumnScale = "scale"
						ColNameIndexName = "indexname"
						ColNameIndexUnique = "isunique"
						ColNameIndexColumnName = "Name"
				End select
				' Clear has already run above, so no refresh is requested.
				GetTables(False)
			End if
		End Set
	End Property
	
	Private Sub Clear()
		SchemaTables.Clear
		intNumTables = 0
	End sub

	Default Public ReadOnly Property GetTable(TableName as string) as clsDatabaseSchemaTable
		get
			Try
				if SchemaTables IsNot Nothing Then
					Dim Schema as String = ""
					'Devart qualifies SQL Server table names with catalog, schema and table name
					'user supplied name can OPTIONALLY contain the schema
					If TableName.Contains(".") then
						' A name such as "dbo.Orders" is split at the dot: TrimTo's result becomes
						' the schema filter and TrimAfter's result the table name.
						Schema = TableName.TrimTo(".")
						TableName = TableName.TrimAfter(".")
					End If

					For each tbl as clsDatabaseSchemaTable In SchemaTables
						' Table names compare case-insensitively and schemas exactly. An empty
						' schema filter matches any schema, so the first table with that name in
						' the sorted list wins.
						if (tbl.Schema = Schema or Schema.Length = 0) AndAlso tbl.Name.ToLower() = TableName.ToLower() Then
							' Columns and indexes load on first lookup. A load that found no rows
							' leaves its flag false, so it is tried again on the next lookup.
							if tbl.ColumnsLoaded = false then GetColumns(tbl)
							if tbl.IndexesLoaded = false and blnGetIndexes = True then GetIndexes(tbl)
							return tbl
						End If
					Next
				End If
				return Nothing
			Catch
				return Nothing
			End try
		End get
	End Property

	Private Function GetTables(optional Refresh as boolean=false) as integer
		Try
			strLastError = ""
			Dim intNum as integer
			Dim ThisRow as DataRow
			Dim TableType as string
            
            ' Without Refresh, rows are appended to whatever is already cached.
            If Refresh = True then Clear
            
            ' Open the connection and get schema information.
			Using Conn As New UniConnection(strConnectionString)
				Conn.Open()
				Conn.GetSchema()
                
                ' Get the DataTable.
				Dim Columns as DataTable
                
				Dim aRestrictionValues As String()
				' The restriction limits which tables come back: SQLite's main database; for
				' PostgreSQL, the schema from the connection string, or "public" when none is
				' given; otherwise the value ConnectionStringInstance extracts.
				Select case Provider
					Case DatabaseType.SQLite
						aRestrictionValues = New String() {"main"}
					Case DatabaseType.PostgreSQL 
						' filter to only public tables (or that specified in connection string)
						Dim schema as string = strConnectionString.ConnectionStringSchema
						If schema.Length = 0 Then schema = "public"
						aRestrictionValues = New String() {schema}
					Case Else
						aRestrictionValues = New String() {strConnectionString.ConnectionStringInstance()}
				End select
				Columns = Conn.GetSchema("Tables",aRestrictionValues)
				if Columns IsNot Nothing Then
					For each ThisRow in Columns.Rows
						' Rows whose type reads "view" in any case become views; every other type
						' is recorded as a table.
						TableType = ReadString(ThisRow, ColNameTableType).ToLower
						' intNum counts this call only and is returned, while intNumTables keeps
						' the running total across calls.
						intNum = intNum + 1
						Dim tbl as New clsDatabaseSchemaTable
						if ColNameTableCatalog.Length > 0 then tbl.Catalog = ReadString(ThisRow, ColNameTableCatalog)
						if ColNameTableSchema.Length > 0 then tbl.Schema = ReadString(ThisRow, ColNameTableSchema)
						tbl.Name = ReadString(ThisRow, ColNameTableName)
						if TableType="view" then
							tbl.ItemType = DatabaseSchemaItemType.View
						Else
							tbl.ItemType = DatabaseSchemaItemType.Table
						End if
						SchemaTables.Add(tbl)
						intNumTables += 1
					Next
				End If
				Conn.Close()
			End Using
			' Sorting uses clsDatabaseSchemaTable's own comparison, and GetTable's first-match
			' search follows this order.
			SchemaTables.Sort()
			Return intNum
		Catch ex As UniException
			SQLError(ex,"GetTables")
			Return 0
		Catch
			SchemaError("GetTables")
			Return 0
		End try

	End function

	Private Function GetIndexes(ThisTable as clsDatabaseSchemaTable) as integer
		Try
			strLastError = ""
			Dim Idx as clsDatabaseSchemaIndex, intNum as integer
			
			Dim TableName as string = ThisTable.Name
			Dim TableSchema as string = ThisTable.Schema
			Dim TableCatalog as string = ThisTable.Catalog
			' Open the connection and get schema informations.
			Using Conn As New UniConnection(strConnectionString)
				Conn.Open()

                ' Get the DataTable.
                
				Dim aRestrictionValues As String()
				' Restriction arrays follow each provider's Indexes collection layout: schema or
				' catalog first, then the table, with "%" as the index-name slot where one exists.
				Select case Provider
                    Case DatabaseType.PostgreSQL, DatabaseType.Oracle
                        aRestrictionValues = New String() {TableSchema, TableName, "%"}
                    Case DatabaseType.MySQL
                        aRestrictionValues = New String() {TableCatalog, TableName, "%"}
                    Case DatabaseType.SQLite
                        aRestrictionValues = New String() {"main", TableName}
                    Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                        aRestrictionValues = New String() {TableCatalog, TableSchema, TableName}
                    case Else
                        aRestrictionValues = New String() {TableCatalog, TableName, "%"}
				End select
                Dim Indexes as DataTable = Conn.GetSchema("Indexes",aRestrictionValues)
                ' With no index rows the method jumps to ended, leaving IndexesLoaded false and
                ' returning 0.
                If Indexes is Nothing then goto ended
                if Indexes.Rows.Count = 0 Then goto ended
				ThisTable.IndexesLoaded = True
				' Clearing before adding makes a reload replace the list instead of duplicating
				' it.
				ThisTable.Indexes.Clear()
				For each ThisRow as datarow in Indexes.Rows
					intNum += 1
					Idx = new clsDatabaseSchemaIndex
					Idx.Name = ReadString(ThisRow, ColNameIndexName)
                    Idx.Unique = ReadString(ThisRow, ColNameIndexUnique).BoolFromString()
                    ' Get the cols for the index
                    Select case Provider
                        Case DatabaseType.PostgreSQL, DatabaseType.Oracle
                            aRestrictionValues = New String() {TableSchema, TableName, Idx.Name}
                        Case DatabaseType.MySQL
                            aRestrictionValues = New String() {TableCatalog, TableName, Idx.Name}
                            ' The restriction above already holds the raw name, so renaming here
                            ' does not affect the column lookup; for table "orders", MySQL's
                            ' "PRIMARY" becomes "PK_orders".
                            if idx.Name = "PRIMARY" then
                                idx.Name = String.Format("PK_{0}",ThisTable.Name)
                            End if
                        Case DatabaseType.SQLite
                            aRestrictionValues = New String() {"main", TableName, Idx.Name}
                            ' SQLite's generated index names lose these prefixes only after the
                            ' lookup restriction is built with the raw name.
                            idx.Name = idx.Name.Replace("sqlite_autoindex_","")
                            idx.Name = idx.Name.Replace("sqlite_master_","")
                        Case Else
                            aRestrictionValues = New String() {TableCatalog, TableSchema, TableName, Idx.Name}
                    End select
                    Dim IndexColumns as DataTable = Conn.GetSchema("IndexColumns",aRestrictionValues)
                    If IndexColumns IsNot Nothing
                        For Each rowCol As DataRow In IndexColumns.Rows
                            ' Column names are joined in the returned row order, e.g. "id,name",
                            ' and this string is the key for the duplicate check below.
                            If idx.ColumnNames.Length > 0 Then idx.ColumnNames += ","
                            idx.ColumnNames += ReadString(rowCol, ColNameIndexColumnName)
                        Next
                        ' Ensure this doesnt duplicate the primary key
                        ' MySQL defines a primary indexdef and a unique indexdef containing the same col(s)
                        For each thisidx in ThisTable.Indexes
                            ' The comparison is exact, so the same columns in another order or
                            ' case count as a different index. A later index with an identical
                            ' list is dropped.
                            If thisidx.ColumnNames = Idx.ColumnNames Then
                                idx = Nothing
                                exit for
                            End if
                        Next
                    End If
                    ' Idx is Nothing only after a duplicate was found; intNum still counted it, so
                    ' the return value is index rows read, not indexes kept.
                    If idx IsNot Nothing Then
                        ThisTable.Indexes.Add(Idx)
                    End If
                Next
                ' Both the empty-result jumps and the normal path close the connection here.
                ended:
				Conn.Close()
			End Using
			Return intNum
		Catch ex As UniException
			SQLError(ex,"GetIndexes")
			Return 0
		Catch
			SchemaError("GetIndexes")
			Return 0
		End try
	End Function

	Private Function GetColumns(ThisTable as clsDatabaseSchemaTable) as integer
		Try
			strLastError = ""
			Dim Col as clsDatabaseSchemaColumn
			Dim intNum as integer
			' Open the connection and get schema informations.
			Using Conn As New UniConnection(strConnectionString)
				Conn.Open()

                ' Get the DataTable.
                
                Dim COLUMNS as DataTable
                
				Dim aRestrictionValues As String()
				Select case Provider
                    Case DatabaseType.PostgreSQL, DatabaseType.Oracle
                        aRestrictionValues = New String() {ThisTable.Schema, ThisTable.Name, "%"}
                    Case DatabaseType.MySQL
                        aRestrictionValues = New String() {ThisTable.Catalog, ThisTable.Name, "%"}
                    Case DatabaseType.SQLite
                        aRestrictionValues = New String() {"main", ThisTable.Name}
                    Case Else
                        aRestrictionValues = New String() {ThisTable.Catalog, ThisTable.Schema, ThisTable.Name, "%"}
				End select
                Columns = Conn.GetSchema("Columns",aRestrictionValues)
                
                If Columns IsNot Nothing
                    ' An empty result leaves ColumnsLoaded false and the existing list untouched,
                    ' but the auto-increment checks below still run over that list.
                    If Columns.Rows.Count > 0 Then
                        ThisTable.ColumnsLoaded = True
                        ThisTable.Columns.Clear()
                        dim ColName as String = ""
                        For each ThisRow as datarow in Columns.Rows

                            ColName = ReadString(ThisRow, ColNameColumnName)
                            Dim ColType as string = ReadString(ThisRow,ColNameColumnType)
                            ' ReadString returns every value as text, and a missing or unmapped
                            ' field gives an empty string before IntFromString or BoolFromString
                            ' converts it.
                            Dim ColLength as integer = ReadString(ThisRow, ColNameColumnLength).IntFromString()
                            Dim ColDefault as string = ReadString(ThisRow, ColNameColumnDefaultValue)
                            Dim ColNullable as boolean = ReadString(ThisRow, ColNameColumnNullable).BoolFromString()
                            Dim ColPos as integer = ReadString(ThisRow, ColNameColumnPosition).IntFromString()
                            Dim ColPrecision as integer = ReadString(ThisRow, ColNameColumnPrecision).IntFromString()
                            Dim ColScale as integer = ReadString(ThisRow, ColNameColumnScale).IntFromString()
                            
                            ' Rows without a name are skipped and not counted.
                            If Not String.IsNullOrEmpty(ColName) Then
                                intNum += 1
                                Col = new clsDatabaseSchemaColumn
                                Col.Table = ThisTable.Name
                                Col.Schema = ThisTable.Schema
                                Col.Name = ColName
                                Col.DataTypeNative = ColType
                                ' The provider's own type name is kept alongside the
                                ' DbTypeUniversal mapping.
                                Col.DataType = ColType.DbTypeUniversal
                                Col.DefaultValue = ColDefault
                                Col.Nullable = ColNullable
                                Col.Position = ColPos
                                Col.Precision = ColPrecision
                                Col.Scale = ColScale
                                Col.MaxLength = ColLength
                                Select case Provider
                                    ' Only plain SQL Server, not Azure, has parentheses stripped
                                    ' from default values through RemoveEnclosings.
                                    case DatabaseType.SQLServer
                                        If Col.DefaultValue.Length > 0 Then
                                            Col.DefaultValue = Col.DefaultValue.RemoveEnclosings("(",")")
                                        End if
                                End Select
                                ThisTable.Columns.Add(Col)
                            End If
                        Next
                        ' Sorting uses clsDatabaseSchemaColumn's own comparison.
                        ThisTable.Columns.Sort()
                    End If
                    Select case Provider
                        Case DatabaseType.SQLite
                            Dim com as UniCommand = Conn.CreateCommand
                            ' SQLite exposes AUTOINCREMENT only in the table's CREATE statement,
                            ' so that text is fetched from sqlite_schema. Single quotes in the
                            ' name are doubled to keep the literal intact.
                            com.CommandText = string.Format("SELECT sql FROM sqlite_schema WHERE type='table' AND tbl_name='{0}'", ThisTable.Name.Replace("'", "''"))
                            ' If no row matches, ExecuteScalar returns Nothing and ToString
                            ' throws; the bare Catch then records the error in LastError.
                            Dim SQL as string = com.ExecuteScalar.ToString()
                            ' The statement is reduced with TrimBlanks and TrimAfter("(") and
                            ' split on commas, giving one piece per column definition or
                            ' constraint.
                            dim LL as List(Of String) = sql.TrimBlanks().TrimAfter("(").SplitToList(",", False)
                            For each str as string In LL
                                ' For a piece containing AUTOINCREMENT, the result of TrimTo(" ")
                                ' with [] or double-quote enclosures removed is taken as the
                                ' column name. It is matched case-insensitively and only the first
                                ' match is flagged.
                                If str.ContainsCaseInsensitive("AUTOINCREMENT") Then
                                    str = str.Trim()
                                    str = str.TrimTo(" ")
                                    str = str.RemoveEnclosings("[","]")
                                    str = str.RemoveEnclosings("""","""")
                                    For each col in ThisTable.Columns
                                        if col.Name.ToLower = str.ToLower
                                            col.AutoInc = True
                                            exit for
                                        End if
                                    Next
                                End if
                            Next

                        Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                            Dim com as UniCommand = Conn.CreateCommand
                            For each col in ThisTable.Columns
                                ' One query per column: columnproperty returns 1 for identity
                                ' columns. Schema and table are wrapped with QUOTENAME, and
                                ' embedded quotes are doubled.
                                com.CommandText=string.Format("SELECT columnproperty(object_id(QUOTENAME('{2}') + '.' + QUOTENAME('{0}')),'{1}','IsIdentity')",ThisTable.Name.Replace("'", "''"),col.Name.Replace("'", "''"),ThisTable.Schema.Replace("'", "''"))
                                IF com.ExecuteScalar.ToString() = "1" Then col.AutoInc = True
                            Next
                        Case DatabaseType.MySQL
                            Dim com as UniCommand = Conn.CreateCommand
                            For each col in ThisTable.Columns
                                ' MySQL reports auto-increment in the EXTRA text. The table's
                                ' Catalog serves as TABLE_SCHEMA because MySQL tables get no
                                ' Schema here.
                                com.CommandText=string.Format("SELECT EXTRA FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='{2}' AND TABLE_NAME='{0}' AND COLUMN_NAME='{1}';",ThisTable.Name.Replace("'", "''"),col.Name.Replace("'", "''"),ThisTable.Catalog.Replace("'", "''"))
                                IF com.ExecuteScalar.ToString().ContainsCaseInsensitive("auto_increment") Then col.AutoInc = True
                            Next
                        Case DatabaseType.PostgreSQL
                            Dim com as UniCommand = Conn.CreateCommand
                            For each col in ThisTable.Columns
                                com.CommandText=string.Format("select is_identity from information_schema.columns where table_schema='{2}' and table_name='{0}' and column_name='{1}';",ThisTable.Name.Replace("'", "''"),col.Name.Replace("'", "''"),ThisTable.Schema.Replace("'", "''"))
                                ' is_identity holds "YES" for identity columns, and the check
                                ' ignores case.
                                IF com.ExecuteScalar.ToString().ContainsCaseInsensitive("yes") Then col.AutoInc = True
                            Next
                    End Select
                End If
				Conn.Close()
			End Using
			' Returns the number of named column rows read, or 0 on an empty result or a failure.
			Return intNum
		Catch ex As UniException
			SQLError(ex,"GetColumns")
			Return 0
		Catch
			SchemaError("GetColumns")
			Return 0
		End try
	End function

	Private Function ReadString(DR As DataRow, ColName As String) As String
		Try
			' Returns an empty string for an empty column name, a DBNull value, or a column the
			' row lacks (that lookup throws and is caught), so callers need no null checks.
			If Not String.IsNullOrEmpty(ColName) AndAlso Not IsDBNull(DR(ColName)) Then Return DR(ColName).ToString()
			Return ""
		Catch
			Return ""
		End Try
	End Function

	Private Sub SQLError(ex as UniException,FromProc as string)
		Try
			' The cast reaches ErrorCode on the ExternalException base, giving text like "<code>
			' <message> FROM GetIndexes". If formatting fails, LastError keeps the empty value the
			' caller set.
			strLastError = string.Format("{0} {1} FROM {2}", CType(ex, System.Runtime.InteropServices.ExternalException).ErrorCode, ex.Message,FromProc)
		Catch
			' do nothing
		End Try
	End sub
	Private Sub SchemaError(FromProc as string)
		' Err.Description holds the message of the exception the caller's bare Catch has just
		' caught.
		strLastError = string.Format("{0} FROM {1}", Err.Description,FromProc)
	End Sub

End Class
