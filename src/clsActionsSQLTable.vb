' Builds parameterized INSERT, UPDATE and SELECT text for one or more tables from lists of extract
' fields. clsActionsSQLUpdateTables keeps the tables in order, and its default indexer returns a
' table by name, creating the table if needed. Its three statement properties join each table's
' statement in list order. clsActionsSQLTable turns each field into a column name, quoted by
' SQLField when required, paired with the field's DatabaseParameterName; fields with KeyExists
' become WHERE conditions. The database type given at construction is handed to every table and
' controls Oracle's missing semicolon and PostgreSQL's quoting.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Class clsActionsSQLUpdateTables
    Dim _List As List(Of clsActionsSQLTable)
    Property List As List(Of clsActionsSQLTable)
        Get
            Return _List
        End Get
        Set(value As List(Of clsActionsSQLTable))
            _List = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed at construction and passed to every table the indexer creates.
    ''' </summary>
    ReadOnly ThisDatabaseType As DatabaseType

    Sub New(ConnectionType As DatabaseType)
        ThisDatabaseType = ConnectionType
        List = New List(Of clsActionsSQLTable)
    End Sub

    ''' <summary>
    ''' A get-or-create lookup. Names are compared after lowercasing and trimming, so "Orders " and
    ''' "orders" return the same table. A new table keeps the name exactly as passed, and SQLField
    ''' trims it later. After an exception it logs through SystemError and returns Nothing.
    ''' </summary>
    Default ReadOnly Property TableForTableName(TableName As String) As clsActionsSQLTable
        Get
            Try
                For Each sqlTable In List
                    If sqlTable.Table.ToLower.Trim = TableName.ToLower.Trim Then Return sqlTable
                Next
                Dim SqlTable1 As New clsActionsSQLTable(ThisDatabaseType)
                SqlTable1.Table = TableName
                List.Add(SqlTable1)
                Return SqlTable1
            Catch ex As Exception
                TGlobals.SystemError("clsActionsSQLUpdateTables.TableForTableName", "")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Appends each table's text with no extra separator; each statement already ends with its own
    ''' line break. An exception in any table makes the whole result an empty string.
    ''' </summary>
    ReadOnly Property SelectStatements(Optional IncludeComments As Boolean = False) As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                For Each sqlTable In List
                    sb.Append(sqlTable.SelectStatement(IncludeComments))
                Next
                Return sb.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    ReadOnly Property InsertStatements(Optional IncludeComments As Boolean = False) As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                For Each sqlTable In List
                    sb.Append(sqlTable.InsertStatement(IncludeComments))
                Next
                Return sb.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    ReadOnly Property UpdateStatements(Optional IncludeComments As Boolean = False) As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                For Each sqlTable In List
                    sb.Append(sqlTable.UpdateStatement(IncludeComments))
                Next
                Return sb.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

End Class

Public Class clsActionsSQLTable
    Dim _Table As String = ""
    Property Table As String
        Get
            Return _Table
        End Get
        Set(value As String)
            _Table = value
        End Set
    End Property
    Dim _Fields As List(Of clsActionExtractField)
    Property Fields As List(Of clsActionExtractField)
        Get
            Return _Fields
        End Get
        Set(value As List(Of clsActionExtractField))
            _Fields = value
        End Set
    End Property

    ReadOnly ThisDatabaseType As DatabaseType
    Sub New(ConnectionType As DatabaseType)
        ThisDatabaseType = ConnectionType
        Fields = New List(Of clsActionExtractField)
    End Sub
    ''' <summary>
    ''' Column names and parameter names are appended in the same loop, so the Nth column lines up
    ''' with the Nth parameter.
    ''' </summary>
    ReadOnly Property InsertStatement(Optional IncludeComments As Boolean = False) As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                Dim sbFields As New Text.StringBuilder
                Dim sbParams As New Text.StringBuilder
                For Each AField As clsActionExtractField In Fields
                    If sbFields.Length > 0 Then sbFields.Append(",")
                    sbFields.Append(SQLField(AField.InsertFieldName))
                    If sbParams.Length > 0 Then sbParams.Append(",")
                    sbParams.Append(AField.DatabaseParameterName)
                Next

                ' With no fields, the result is either empty or, when IncludeComments is set, a
                ' single "--" comment line.
                If sbFields.Length > 0 Then
                    sb.Append($"INSERT INTO {SQLField(Table)} (")
                    sb.Append(sbFields.ToString)
                    sb.Append(")")
                    sb.Append(vbCrLf)
                    sb.Append("VALUES (")
                    sb.Append(sbParams)
                    sb.Append(")")
                    ' Every database type except Oracle gets a trailing semicolon; the other
                    ' statements follow the same rule.
                    If ThisDatabaseType <> DatabaseType.Oracle Then sb.Append(";")
                    sb.Append(vbCrLf)
                Else
                    If IncludeComments Then
                        sb.Append("-- ")
                        sb.Append($"No fields for table {Table} no record will be be Inserted.")
                        sb.Append(vbCrLf)
                    End If
                End If

                Return sb.ToString
            Catch
                TGlobals.SystemError("clsActionsSQLTable.InsertStatement", "")
                Return ""

            End Try
        End Get
    End Property
    ''' <summary>
    ''' Non-key fields go into SET as column=parameter, and key fields are joined with AND into
    ''' WHERE. For example, key Id plus field Name gives UPDATE t, SET Name=&lt;param&gt;, WHERE Id
    ''' = &lt;param&gt;. If there are no keys or no non-key fields, no statement is produced.
    ''' </summary>
    ReadOnly Property UpdateStatement(Optional IncludeComments As Boolean = False) As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                Dim sbFields As New Text.StringBuilder
                Dim sbKeys As New Text.StringBuilder

                For Each AField As clsActionExtractField In Fields
                    If Not AField.KeyExists Then
                        If sbFields.Length > 0 Then sbFields.Append(",")
                        sbFields.Append(SQLField(AField.InsertFieldName))
                        sbFields.Append("=")
                        sbFields.Append(AField.DatabaseParameterName)
                    Else
                        If sbKeys.Length > 0 Then sbKeys.Append(" AND ")
                        sbKeys.Append(SQLField(AField.InsertFieldName))
                        sbKeys.Append(" = ")
                        sbKeys.Append(AField.DatabaseParameterName)
                    End If
                Next

                ' The And here evaluates both sides; both lists must be non-empty for a statement
                ' to be written.
                If sbKeys.Length > 0 And sbFields.Length > 0 Then
                    sb.Append($"UPDATE {SQLField(Table)}")
                    sb.Append(vbCrLf)
                    sb.Append("SET ")
                    sb.Append(vbCrLf)
                    sb.Append(sbFields.ToString)
                    If sbKeys.Length > 0 Then
                        sb.Append(vbCrLf)
                        sb.Append("WHERE ")
                        sb.Append(sbKeys)
                    End If
                    If ThisDatabaseType <> DatabaseType.Oracle Then sb.Append(";")
                    sb.Append(vbCrLf)
                Else
                    If IncludeComments Then
                        sb.Append("-- ")
                        sb.Append($"No key fields for table {Table} data will only be Inserted.")
                        sb.Append(vbCrLf)
                    End If
                End If

                Return sb.ToString
            Catch
                TGlobals.SystemError("clsActionsSQLTable.UpdateStatement", "")
                Return ""

            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses only key fields, so a table without keys produces no SELECT. It then gives the same
    ''' optional comment as UpdateStatement.
    ''' </summary>
    ReadOnly Property SelectStatement(Optional IncludeComments As Boolean = False) As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                Dim sbKeys As New Text.StringBuilder

                For Each AField As clsActionExtractField In Fields
                    If AField.KeyExists Then
                        If sbKeys.Length > 0 Then sbKeys.Append(" AND ")
                        sbKeys.Append(SQLField(AField.InsertFieldName))
                        sbKeys.Append("=")
                        sbKeys.Append(AField.DatabaseParameterName)
                    End If
                Next

                If sbKeys.Length > 0 Then
                    sb.Append($"SELECT * FROM {SQLField(Table)}")
                    If sbKeys.Length > 0 Then
                        sb.Append(vbCrLf)
                        sb.Append("WHERE ")
                        sb.Append(sbKeys)
                    End If
                    If ThisDatabaseType <> DatabaseType.Oracle Then sb.Append(";")
                    sb.Append(vbCrLf)
                Else
                    If IncludeComments Then
                        sb.Append("-- ")
                        sb.Append($"No key fields for table {Table} data will only be Inserted.")
                        sb.Append(vbCrLf)
                    End If
                End If

                Return sb.ToString
            Catch
                TGlobals.SystemError("clsActionsSQLTable.SelectStatement", "")
                Return ""

            End Try
        End Get
    End Property
    ''' <summary>
    ''' Trims the name, then quotes it when it contains a space or a dot, or is a SQL reserved word.
    ''' On PostgreSQL, any name with uppercase letters is also quoted, because PostgreSQL folds
    ''' unquoted identifiers to lowercase. So "OrderDate" is quoted there but left bare on other
    ''' types, and "dbo.Orders" is quoted as a single name. On an exception, it returns Field as it
    ''' stands at that point.
    ''' </summary>
    Private Function SQLField(Field As String) As String
        Try
            Dim Quote As Boolean
            Field = Field.Trim
            If Field.Contains(" ") Or Field.Contains(".") Or CoreExtensionMethods.IsSQLReservedWord(Field) Then Quote = True
            If ThisDatabaseType = DatabaseType.PostgreSQL Then
                If Field <> Field.ToLower Then Quote = True
            End If
            If Quote Then Field = ExtensionMethods.Enclose(Field, """", "")
            Return Field
        Catch
            Return Field
        End Try
    End Function

End Class
