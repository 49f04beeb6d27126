''' <summary>
''' Describes one column of a database table as settable metadata, and derives from it the values
''' needed to use that column in SQL: a parameter placeholder, a dotted identifier, a Devart
''' UniDbType for binding, and a type keyword for a column definition in a chosen dialect. Both type
''' mappings switch on the lower-cased DataType, so DataType has to hold one of the generic names
''' listed in those switches. A name that matches no case falls back to VarChar for binding and TEXT
''' for definitions. Instances order by Position through CompareTo, so List.Sort puts a list of
''' columns back into table order.
''' </summary>
Public Class clsDatabaseSchemaColumn
   Implements IComparable(Of clsDatabaseSchemaColumn)
   ''' <summary>
   ''' Schema, Table and Name start as empty strings, so Id and ParameterName work on a fresh
   ''' instance; ParameterName calls Replace on Name, so Name must not be set to Nothing before that
   ''' getter is read.
   ''' </summary>
   Public Property Schema As String = ""
   Public Property Table As String = ""
   Public Property Name As String = ""
   ''' <summary>
   ''' Neither type mapping below reads this value; both switch on DataType alone.
   ''' </summary>
   Public Property DataTypeNative As String = ""
   ''' <summary>
   ''' Matched after ToLower but without Trim, so "INT" maps like "int" while " int" falls to the
   ''' Case Else branches; an empty string also lands there.
   ''' </summary>
   Public Property DataType As String = ""
   ''' <summary>
   ''' Length, precision and scale are carried as data only; CreateColumnType returns bare keywords
   ''' such as VARCHAR or DECIMAL and never appends a size.
   ''' </summary>
   Public Property MaxLength As Integer
   Public Property Precision As Integer
   Public Property Scale As Integer
   Public Property AutoInc As Boolean
   Public Property Nullable As Boolean
   Public Property DefaultValue As String = ""
   ''' <summary>
   ''' Sort key for CompareTo; columns with equal Position compare as 0, so their relative order
   ''' after List.Sort, which is not stable, is not fixed.
   ''' </summary>
   Public Property Position As Integer
   Public ReadOnly Property ParameterName As String
      Get
         Dim oTemp As String = Name
         oTemp = oTemp.Replace(" ", "_")
         oTemp = oTemp.Replace(".", "_")
         ' Spaces are replaced before Trim runs, so a leading or trailing space survives as an
         ' underscore: " Qty" gives "@_qty", not "@qty".
         Return $"@{oTemp.ToLower.Trim}"
      End Get
   End Property
   ''' <summary>
   ''' Joins the three parts with dots; an empty Schema yields a leading dot, e.g. ".Orders.Id".
   ''' </summary>
   Public ReadOnly Property Id As String
      Get
         Return $"{Schema}.{Table}.{Name}"
      End Get
   End Property
   ''' <summary>
   ''' Gives the Devart UniDbType to use when binding a parameter for this column; aliases such as
   ''' "int"/"integer" and "bit"/"boolean" share one result.
   ''' </summary>
   Public ReadOnly Property UniDBType As Devart.Data.Universal.UniDbType
      Get
         Select Case DataType.ToLower
            Case "char"
               Return Devart.Data.Universal.UniDbType.Char
            Case "varchar"
               Return Devart.Data.Universal.UniDbType.VarChar
            Case "text"
               Return Devart.Data.Universal.UniDbType.Clob
            Case "nchar"
               Return Devart.Data.Universal.UniDbType.NChar
            Case "nvarchar"
               Return Devart.Data.Universal.UniDbType.NVarChar
            Case "ntext"
               Return Devart.Data.Universal.UniDbType.NClob
            Case "integer", "int"
               Return Devart.Data.Universal.UniDbType.Int
            Case "bit", "boolean"
               Return Devart.Data.Universal.UniDbType.Boolean
            Case "smallint"
               Return Devart.Data.Universal.UniDbType.SmallInt
            Case "tinyint"
               Return Devart.Data.Universal.UniDbType.TinyInt
            Case "bigint"
               Return Devart.Data.Universal.UniDbType.BigInt
            Case "decimal"
               Return Devart.Data.Universal.UniDbType.Decimal
            Case "currency"
               Return Devart.Data.Universal.UniDbType.Currency
            Case "double"
               Return Devart.Data.Universal.UniDbType.Double
            Case "single"
               Return Devart.Data.Universal.UniDbType.Single
            Case "date"
               Return Devart.Data.Universal.UniDbType.Date
            Case "datetime"
               Return Devart.Data.Universal.UniDbType.DateTime
            Case "datetime2"
               Return Devart.Data.Universal.UniDbType.DateTime2
            Case "time"
               Return Devart.Data.Universal.UniDbType.Time
            Case "timestamp"
               Return Devart.Data.Universal.UniDbType.TimeStamp
            Case "timestamptz"
               Return Devart.Data.Universal.UniDbType.TimeStampTZ
            Case "binary"
               Return Devart.Data.Universal.UniDbType.Binary
            Case "blob"
               Return Devart.Data.Universal.UniDbType.Blob
            Case "guid"
               Return Devart.Data.Universal.UniDbType.Guid
            Case "array"
               Return Devart.Data.Universal.UniDbType.Array
            Case "cursor"
               Return Devart.Data.Universal.UniDbType.Cursor
            Case "intervalds"
               Return Devart.Data.Universal.UniDbType.IntervalDS
            Case "intervalym"
               Return Devart.Data.Universal.UniDbType.IntervalYM
            Case "object"
               Return Devart.Data.Universal.UniDbType.Object
            Case "xml"
               Return Devart.Data.Universal.UniDbType.Xml
            ' Any unlisted name, e.g. "float", binds as VarChar.
            Case Else
               Return Devart.Data.Universal.UniDbType.VarChar
         End Select
      End Get
   End Property
   ''' <summary>
   ''' Default property, so a column can be indexed by dialect, e.g. col(DatabaseType.PostgreSQL).
   ''' The outer switch picks the generic type and the inner one the dialect; dialects not named in
   ''' an inner switch take its Case Else keyword.
   ''' </summary>
   Default Public ReadOnly Property CreateColumnType(DBType As DatabaseType) As String
      Get
         Select Case DataType.ToLower
            Case "char"
               Return "CHAR"
            Case "varchar"
               Return "VARCHAR"
            Case "text"
               ' Only MySQL gets LONGTEXT; every other dialect gets TEXT.
               Select Case DBType
                  Case DatabaseType.MySQL
                     Return "LONGTEXT"
                  Case Else
                     Return "TEXT"
               End Select
            Case "nchar"
               Select Case DBType
                  ' SQLite and PostgreSQL drop the N prefix, so "nchar" becomes CHAR there and
                  ' NCHAR elsewhere; the nvarchar and ntext branches below follow the same rule.
                  Case DatabaseType.SQLite, DatabaseType.PostgreSQL
                     Return "CHAR"
                  Case Else
                     Return "NCHAR"
               End Select
            Case "nvarchar"
               Select Case DBType
                  Case DatabaseType.SQLite, DatabaseType.PostgreSQL
                     Return "VARCHAR"
                  Case Else
                     Return "NVARCHAR"
               End Select
            Case "ntext"
               Select Case DBType
                  Case DatabaseType.SQLite, DatabaseType.PostgreSQL
                     Return "TEXT"
                  ' ntext has three outcomes: TEXT for SQLite and PostgreSQL, LONGTEXT for MySQL,
                  ' NTEXT for the rest.
                  Case DatabaseType.MySQL
                     Return "LONGTEXT"
                  Case Else
                     Return "NTEXT"
               End Select
            Case "integer", "int"
               Return "INTEGER"
            Case "bit", "boolean"
               ' Only SQL Server gets BIT; every other dialect, SQLite included, gets BOOLEAN.
               Select Case DBType
                  Case DatabaseType.SQLServer
                     Return "BIT"
                  Case Else
                     Return "BOOLEAN"
               End Select
            Case "smallint"
               Return "SMALLINT"
            Case "tinyint"
               ' PostgreSQL widens tinyint to SMALLINT.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "SMALLINT"
                  Case Else
                     Return "TINYINT"
               End Select
            Case "bigint"
               Return "BIGINT"
            Case "decimal"
               Return "DECIMAL"
            Case "currency"
               ' PostgreSQL maps currency to MONEY; others keep the CURRENCY keyword.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "MONEY"
                  Case Else
                     Return "CURRENCY"
               End Select
            Case "double"
               Return "DOUBLE"
            Case "single"
               ' PostgreSQL maps single to NUMERIC.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "NUMERIC"
                  Case Else
                     Return "SINGLE"
               End Select
            Case "date"
               Return "DATE"
            Case "datetime"
               ' Both datetime and datetime2 become TIMESTAMP on PostgreSQL.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "TIMESTAMP"
                  Case Else
                     Return "DATETIME"
               End Select
            Case "datetime2"
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "TIMESTAMP"
                  Case Else
                     Return "DATETIME2"
               End Select
            Case "time"
               Return "TIME"
            Case "timestamp"
               ' SQL Server maps timestamp to DATETIME, so "timestamp" with DatabaseType.SQLServer
               ' yields "DATETIME".
               Select Case DBType
                  Case DatabaseType.SQLServer
                     Return "DATETIME"
                  Case Else
                     Return "TIMESTAMP"
               End Select
            Case "timestamptz"
               ' Three-way split: DATETIME for SQL Server, TIMESTAMP without zone for PostgreSQL,
               ' TIMESTAMPTZ for all others.
               Select Case DBType
                  Case DatabaseType.SQLServer
                     Return "DATETIME"
                  Case DatabaseType.PostgreSQL
                     Return "TIMESTAMP"
                  Case Else
                     Return "TIMESTAMPTZ"
               End Select
            Case "binary"
               ' PostgreSQL stores both binary and blob as BYTEA.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "BYTEA"
                  Case Else
                     Return "BINARY"
               End Select
            Case "blob"
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "BYTEA"
                  Case Else
                     Return "BLOB"
               End Select
            Case "guid"
               ' PostgreSQL maps guid to UUID; others get GUID.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "UUID"
                  Case Else
                     Return "GUID"
               End Select
            Case "array"
               Return "ARRAY"
            Case "cursor"
               Return "CURSOR"
            Case "intervalds"
               ' Both interval kinds become INTERVAL on PostgreSQL and NUMERIC on every other
               ' dialect.
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "INTERVAL"
                  Case Else
                     Return "NUMERIC"
               End Select
            Case "intervalym"
               Select Case DBType
                  Case DatabaseType.PostgreSQL
                     Return "INTERVAL"
                  Case Else
                     Return "NUMERIC"
               End Select
            Case "object"
               ' Only Oracle keeps OBJECT; everywhere else the value is declared TEXT.
               Select Case DBType
                  Case DatabaseType.Oracle
                     Return "OBJECT"
                  Case Else
                     Return "TEXT"
               End Select
            Case "xml"
               ' Only SQL Server gets XML; others store it as TEXT.
               Select Case DBType
                  Case DatabaseType.SQLServer
                     Return "XML"
                  Case Else
                     Return "TEXT"
               End Select
            ' An unlisted name, e.g. "float", gives TEXT here while UniDBType gives VarChar for
            ' it.
            Case Else
               Return "TEXT"
         End Select
      End Get
   End Property
   ''' <summary>
   ''' Orders by Position alone, e.g. Position 3 against 5 returns -1 and 5 against 3 returns 1.
   ''' </summary>
   Public Function CompareTo(other As clsDatabaseSchemaColumn) As Integer Implements IComparable(Of clsDatabaseSchemaColumn).CompareTo
      Try
         If other IsNot Nothing Then
            If Position > other.Position Then Return 1
            If Position < other.Position Then Return -1
            Return 0
         Else
            Return 0
         End If
      Catch
         Return 0
      End Try
   End Function
End Class
