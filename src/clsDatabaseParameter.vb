''' <summary>
''' Describes one stored-procedure or query parameter as plain strings and numbers, then maps it
''' onto a Devart UniParameter. NameWithAt builds the placeholder name, and UniDBType turns the Type
''' text into a UniDbType. AssignValue then converts a string into a value that fits the parameter's
''' UniDbType, applying this object's Precision and Scale to some numeric types. AssignValue reads
''' Param.UniDbType rather than this object's Type, so the caller must set the parameter's type
''' first, for example from UniDBType.
''' </summary>
Public Class clsDatabaseParameter
    Public Property Name As String
    Public Property Type As String
    Public Property Size As Integer
    Public Property Precision As Byte
    Public Property Scale As Byte
    Public Property Value As String
    Public Property Direction As String
    Public Property AssignTo As String
    ''' <summary>
    ''' The string properties start empty rather than Nothing, so the string calls in NameWithAt and
    ''' UniDBType work on a new instance. Size, Precision and Scale stay 0, which AssignValue treats
    ''' as "not set".
    ''' </summary>
    Public Sub New()
        Me.Name = ""
        Me.Type = ""
        Me.Value = ""
        Me.Direction = "input"
        Me.AssignTo = ""

    End Sub
    Public ReadOnly Property NameWithAt As String
        Get
            ' Only spaces are replaced, whether or not an "@" is added. For example, "order id"
            ' gives "@order_id" and "@order id" gives "@order_id".
            If Me.Name.StartsWith("@") = False Then
                Return String.Format("@{0}", Me.Name.Replace(" ", "_"))
            Else
                Return Me.Name.Replace(" ", "_")
            End If

        End Get
    End Property
    Public ReadOnly Property UniDBType As Devart.Data.Universal.UniDbType
        Get
            ' The match ignores case, so "NVARCHAR" and "nvarchar" give the same result. Both
            ' "bit" and "boolean" map to Boolean.
            Select Case Me.Type.ToLower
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

                ' Any unlisted name, including the constructor's empty default, falls back to
                ' VarChar.
                Case Else
                    Return Devart.Data.Universal.UniDbType.VarChar

            End Select

        End Get
    End Property

    ''' <summary>
    ''' Returns True once a value is set, and False if any step throws. In that case the outer Catch
    ''' skips the DB_NULL override, and Param may be left only partly updated.
    ''' </summary>
    Public Function AssignValue(ByRef Param As Devart.Data.Universal.UniParameter, ByVal Value As String) As Boolean
        Try

            'check if DB_NULL
            Dim bolDB_NULL As Boolean
            ' The marker is compared case-insensitively. Type conversion still runs on the marker
            ' text first, and the line after the Select replaces the result with DBNull.
            If Value.ToLower = "%db_null%" Then bolDB_NULL = True Else bolDB_NULL = False
            'based on types

            Select Case Param.UniDbType
                Case Devart.Data.Universal.UniDbType.BigInt, Devart.Data.Universal.UniDbType.Currency, Devart.Data.Universal.UniDbType.Decimal, Devart.Data.Universal.UniDbType.Double, Devart.Data.Universal.UniDbType.Int, Devart.Data.Universal.UniDbType.Single, Devart.Data.Universal.UniDbType.SmallInt, Devart.Data.Universal.UniDbType.TinyInt
                    ' Precision and Scale apply only to the fractional types, and only when they
                    ' are above 0. A value of 0 leaves the parameter's existing setting alone.
                    If Param.UniDbType = Devart.Data.Universal.UniDbType.Currency OrElse Param.UniDbType = Devart.Data.Universal.UniDbType.Decimal OrElse Param.UniDbType = Devart.Data.Universal.UniDbType.Double OrElse Param.UniDbType = Devart.Data.Universal.UniDbType.Single Then
                        If Me.Precision > 0 Then Param.Precision = Me.Precision
                        If Me.Scale > 0 Then Param.Scale = Me.Scale
                    End If

                    ' Val reads the leading numeric characters and returns a Double. For example,
                    ' "12.5kg" gives 12.5, and "abc" or "" gives 0 instead of throwing.
                    Param.Value = Val(Value)
                Case Devart.Data.Universal.UniDbType.Date, Devart.Data.Universal.UniDbType.DateTime, Devart.Data.Universal.UniDbType.DateTime2
                    Param.Value = Value.DateFromString
                Case Devart.Data.Universal.UniDbType.Bit, Devart.Data.Universal.UniDbType.Boolean
                    Param.Value = Value.BoolFromString
                Case Devart.Data.Universal.UniDbType.Binary, Devart.Data.Universal.UniDbType.Blob
                    ' A Size of 0 becomes -1, which the length check below treats as unlimited.
                    If Param.Size = 0 Then Param.Size = -1 'total size if too large
                    Dim bResult() As Byte = Nothing
                    ' Text containing ":\" is treated as a file path. Anything else is stored as
                    ' its UTF-8 bytes.
                    If Value.Contains(":\") Then

                        If Value.CheckFileExists = True Then
                            bResult = Value.ReadFileToByteArray
                        End If
                    Else
                        bResult = System.Text.Encoding.UTF8.GetBytes(Value)
                    End If
                    If bResult IsNot Nothing Then
                        ' Bytes are assigned only if they fit. For example, with Size 4, "hello"
                        ' (5 bytes) is skipped and Param.Value keeps its previous value.
                        If Param.Size < 0 OrElse bResult.Length() <= Param.Size Then

                            Param.Value = bResult
                        End If
                    Else

                        ' This is reached only when the path branch produced no bytes.
                        Param.Value = DBNull.Value
                    End If

                Case Devart.Data.Universal.UniDbType.Char, Devart.Data.Universal.UniDbType.Clob, Devart.Data.Universal.UniDbType.NChar, Devart.Data.Universal.UniDbType.NClob, Devart.Data.Universal.UniDbType.NVarChar, Devart.Data.Universal.UniDbType.VarChar
                    'if string then truncate if too many chars

                    If Param.Size > 0 Then
                        ' Text is cut only when the parameter has a positive Size. Otherwise the
                        ' whole string is passed through.
                        Param.Value = Value.Truncate(Param.Size)
                    Else
                        Param.Value = Value
                    End If
                Case Devart.Data.Universal.UniDbType.Guid
                    'get GUId
                    Try
                        ' If parsing fails, the inner Catch swallows the error, so Param.Value is
                        ' left unchanged and the method still returns True.
                        Dim guidResult As System.Guid = System.Guid.Parse(Value)
                        Param.Value = guidResult
                    Catch


                    End Try


                Case Else

                    ' Other types, such as Xml, Time or Cursor, receive the raw string unchanged.
                    Param.Value = Value

            End Select
            If bolDB_NULL = True Then Param.Value = DBNull.Value
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
