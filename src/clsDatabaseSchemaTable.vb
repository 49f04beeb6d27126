''' <summary>
''' Describes one table or view along with its loaded columns and indexes, and turns that
''' description into SQL. CreateStatement emits a CREATE TABLE script followed by one CREATE INDEX
''' per index, quoting names for the chosen database type through Enclose. InsertCommand builds a
''' parameterized INSERT with one parameter per included column. Both read the Columns and Indexes
''' lists, so those lists must be filled first; with no columns, CreateStatement returns an empty
''' string and InsertCommand returns Nothing. CompareTo orders tables and views by a sort key that
''' groups views together.
''' </summary>
Public Class clsDatabaseSchemaTable
    Implements IComparable(Of clsDatabaseSchemaTable)

    Public Property ItemType As DatabaseSchemaItemType
    Public Property Catalog As String = ""
    Public Property Schema As String = ""
    Public Property Name As String
    Public Property ColumnsLoaded As Boolean
    Public Property IndexesLoaded As Boolean
    Public Property Columns As List(Of clsDatabaseSchemaColumn) = New List(Of clsDatabaseSchemaColumn)
    Public Property Indexes As List(Of clsDatabaseSchemaIndex) = New List(Of clsDatabaseSchemaIndex)
    ''' <summary>
    ''' Joins catalog, schema and name with dots; an empty catalog with schema dbo and table Orders
    ''' gives ".dbo.Orders".
    ''' </summary>
    Public ReadOnly Property Id As String
        Get
            Return $"{Catalog}.{Schema}.{Name}"
        End Get
    End Property
    ''' <summary>
    ''' Views get a V_ prefix, so a view named Sales sorts as "V_Sales" and views cluster together
    ''' instead of interleaving with tables.
    ''' </summary>
    Private ReadOnly Property SortName As String
        Get
            If ItemType = DatabaseSchemaItemType.View Then
                Return $"V_{Name}"
            Else
                Return Name
            End If
        End Get
    End Property
    ''' <summary>
    ''' A missing other or any exception reports equality; the VB string operators make Option
    ''' Compare decide case sensitivity.
    ''' </summary>
    Public Function CompareTo(other As clsDatabaseSchemaTable) As Integer Implements IComparable(Of clsDatabaseSchemaTable).CompareTo
        Try
            If other IsNot Nothing Then
                If SortName > other.SortName Then Return 1
                If SortName < other.SortName Then Return -1
                Return 0
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Default indexed property, so table(DBType) returns the script; any failure yields an empty
    ''' string. ForAIContext packs the columns onto one line, lowers the length cutoff and drops
    ''' precision suffixes.
    ''' </summary>
    Default Public ReadOnly Property CreateStatement(DBType As DatabaseType, Optional IncludeAutoInc As Boolean = True, Optional ForAIContext As Boolean = False) As String
        Get
            Try
                If Columns.Count = 0 Then Return ""
                Dim SB As New Text.StringBuilder
                Dim SBColumns As New Text.StringBuilder

                ' A length suffix is written only below this limit; a column with MaxLength 4000
                ' gets "(4000)" normally but no suffix in AI context.
                Dim LimitedMaxLength As Integer = 10000
                If ForAIContext = False Then
                    SB.AppendLine($"CREATE TABLE {Enclose(DBType, Name)}")
                    SB.AppendLine($"(")
                Else
                    LimitedMaxLength = 1000
                    SB.Append($"CREATE TABLE {Enclose(DBType, Name)}(")
                End If

                For Each Column In Columns
                    ' Auto-increment columns are left out only when IncludeAutoInc is False.
                    If IncludeAutoInc = True Or Column.AutoInc = False Then
                        If SBColumns.Length > 0 Then
                            If ForAIContext = False Then
                                SBColumns.AppendLine(",")
                            Else
                                SBColumns.Append(",")
                            End If
                        End If
                        ' The text after the name comes from the column's own default property for
                        ' this database type.
                        SBColumns.Append($"{Enclose(DBType, Column.Name)} {Column(DBType)}")
                        If Column.DataType.DbTypeHasLength Then
                            If Column.MaxLength < LimitedMaxLength Then
                                SBColumns.Append($"({Column.MaxLength})")
                            End If
                        ElseIf Column.DataType.DbTypeUsesPrecision And ForAIContext = False Then
                            ' Precision must be positive and scale must not be negative, so a
                            ' column with scale 0 still gets a suffix.
                            If Column.Precision > 0 And Column.Scale >= 0 Then
                                SBColumns.Append($"({Column.Precision},{Column.Scale})")
                            End If
                        End If
                    End If
                Next
                If ForAIContext = False Then
                    SB.AppendLine(SBColumns.ToString)
                    SB.AppendLine(");")
                Else
                    ' In AI context the closing parenthesis follows the last column on the same
                    ' line.
                    SB.AppendLine($"{SBColumns.ToString});")
                End If

                For Each objIndex In Indexes
                    ' Indexes without column names are skipped; each listed name is enclosed
                    ' separately, so "Id,Order Date" becomes Id,[Order Date] for SQL Server.
                    If objIndex.ColumnNames.Length > 0 Then
                        Dim slColumnNames As List(Of String) = objIndex.ColumnNames.SplitToList(",", False)
                        Dim sColumnNames As String = ""
                        For Each sColumn In slColumnNames
                            If sColumnNames.Length > 0 Then sColumnNames = $"{sColumnNames},"
                            sColumnNames = $"{sColumnNames}{Enclose(DBType, sColumn)}"
                        Next
                        SB.AppendLine($"CREATE{IIf(objIndex.Unique, " UNIQUE", "")} INDEX {Enclose(DBType, objIndex.Name)} ON {Enclose(DBType, Name)} ({sColumnNames});")
                    End If
                Next
                Return SB.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Names are wrapped only when they need it or are reserved words: brackets for SQL Server and
    ''' SQLite, backticks for MySQL, double quotes otherwise.
    ''' </summary>
    Private Function Enclose(DBType As DatabaseType, Name As String) As String
        If Name.SQLNameNeedsEnclosing = True OrElse Name.IsSQLReservedWord Then
            Dim EncloseLeft As String = $""""
            Dim EncloseRight As String = $""""
            Select Case DBType
                Case DatabaseType.SQLServer, DatabaseType.SQLite
                    EncloseLeft = "["
                    EncloseRight = "]"
                Case DatabaseType.MySQL
                    EncloseLeft = "`"
                    EncloseRight = "`"
            End Select
            Return $"{EncloseLeft}{Name}{EncloseRight}"
        End If
        Return Name
    End Function
    ''' <summary>
    ''' Unlike CreateStatement, this excludes auto-increment columns by default. Parameters are
    ''' created with names and types but no values, so the caller assigns them before executing.
    ''' </summary>
    Public ReadOnly Property InsertCommand(Optional IncludeAutoInc As Boolean = False) As Devart.Data.Universal.UniCommand
        Get
            Try
                If Columns.Count = 0 Then Return Nothing
                Dim objCommand As New Devart.Data.Universal.UniCommand
                Dim objParam As Devart.Data.Universal.UniParameter
                Dim SB As New Text.StringBuilder
                Dim SBValues As New Text.StringBuilder
                For Each objColumn In Columns
                    If IncludeAutoInc = True Or objColumn.AutoInc = False Then
                        ' Column list, placeholder list and the parameter collection are appended
                        ' in the same order, keeping them aligned.
                        If SB.Length > 0 Then SB.Append(",")
                        SB.Append($"{objColumn.Name.EncloseInQuotes}")
                        If SBValues.Length > 0 Then SBValues.Append(",")
                        SBValues.Append($"{objColumn.ParameterName}")
                        objParam = New Devart.Data.Universal.UniParameter
                        objParam.ParameterName = objColumn.ParameterName
                        objParam.UniDbType = objColumn.UniDBType
                        objCommand.Parameters.Add(objParam)
                    End If
                Next
                ' The table name uses SQLEnclose and the columns EncloseInQuotes, not the
                ' dialect-specific Enclose.
                objCommand.CommandText = $"INSERT INTO {Name.SQLEnclose(True)} ({SB}) VALUES ({SBValues});"
                Return objCommand
            Catch
                Return Nothing
            End Try
        End Get
    End Property
End Class
