' Holds one field pulled from a message by an extraction action, carrying its raw text Value
' together with settings copied from that action. The FieldType drives every derived member: the
' typed value sent as a database parameter and the type reported as a .NET Type, as a type-name
' string or through the ValueIs category flags. The database parameter name is built from
' InsertField. DotNetType can also be set, which maps a .NET type back to a FieldType.
Option Strict On
Public Class clsMessageExtractedField
    Public Sub New(ForFieldAction As clsActionExtractField)
        ' With no action supplied, every property keeps its declared default, such as empty
        ' strings and a zero FieldLength.
        If ForFieldAction IsNot Nothing Then
            Name = ForFieldAction.Name
            FieldLength = ForFieldAction.MaxLength
            FieldType = CType(ForFieldAction.FieldType, ExtractFieldType)
            InsertField = ForFieldAction.InsertFieldName
            InsertInto = ForFieldAction.InsertInto
            KeyField = ForFieldAction.KeyExists
        End If
    End Sub
    Public Property Name As String = ""
    ''' <summary>
    ''' Raw extracted text; the typed members below convert it on each read rather than storing a
    ''' converted copy.
    ''' </summary>
    Public Property Value As String = ""
    Public Property InsertInto As String = ""
    Public Property InsertField As String = ""
    Public Property KeyField As Boolean
    Public Property FieldType As ExtractFieldType
    Public Property FieldLength As Integer
    Public Property ErrorText As String = ""
    Public Property CancelAutomation As Boolean
    Public Property Index As Integer
    Public ReadOnly Property DatabaseParameterName As String
        Get
            ' Example: InsertField " Order Number " is trimmed and its inner spaces become
            ' underscores, giving "@Order_Number".
            Return String.Format("@{0}", InsertField.Trim.Replace(" ", "_"))
        End Get
    End Property
    Public ReadOnly Property NameEnclosed As String
        Get
            ' The delimiters are read from TGlobals each time, and Name is inserted between them
            ' as it stands.
            Return TGlobals.ReplaceEncloseStart & Name & TGlobals.ReplaceEncloseEnd
        End Get
    End Property
    Public ReadOnly Property DatabaseParameterValue As Object
        Get
            Try
                ' Converts Value according to FieldType; if any conversion throws, the outer Catch
                ' returns Nothing rather than a default value.
                Select Case FieldType
                    Case ExtractFieldType.TypeString, ExtractFieldType.TypeText
                        ' A FieldLength of zero or less means no limit, so the text is passed
                        ' through unchanged.
                        If FieldLength > 0 Then
                            Return Truncate(Value, FieldLength)
                        Else
                            Return Value
                        End If
                    Case ExtractFieldType.TypeNumeric
                        Try
                            If Value.Length > 0 Then
                                ' Val returns a Double, so "12.5" becomes 12.5 even though
                                ' DotNetType reports Integer for TypeNumeric; text that IsNumeric
                                ' rejects, such as "abc", and empty text both give 0.
                                If IsNumeric(Value) = True Then
                                    Return Val(Value)
                                Else
                                    Return 0
                                End If
                            Else
                                Return 0
                            End If
                        Catch
                            Return 0
                        End Try
                    ' The remaining numeric, date and boolean types are handed to the FromString
                    ' helper that matches each type.
                    Case ExtractFieldType.TypeInteger
                        Return IntFromString(Value)
                    Case ExtractFieldType.TypeSmallInt
                        Return ShortFromString(Value)
                    Case ExtractFieldType.TypeSingle
                        Return SngFromString(Value)
                    Case ExtractFieldType.TypeDecimal
                        Return DecimalFromString(Value)
                    Case ExtractFieldType.TypeDouble
                        Return DblFromString(Value)
                    Case ExtractFieldType.TypeDate, ExtractFieldType.TypeTime, ExtractFieldType.TypeDateTime
                        Return DateFromString(Value)
                    Case ExtractFieldType.TypeBoolean
                        Return BoolFromString(Value)
                    ' Any other field type is passed on as the raw text.
                    Case Else
                        Return Value
                End Select
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property DateValue As Date
        Get
            ' Non-date field types return Date.MinValue without attempting a parse.
            If ValueIsDate = True Then
                Return DateFromString(Value)
            Else
                Return Date.MinValue
            End If
        End Get
    End Property
    Public ReadOnly Property EmbeddedType As String
        Get
            ' This name mapping differs from DotNetType: TypeTime reports String, TypeNumeric and
            ' TypeSmallInt report Int32, and TypeSingle reports Double.
            Select Case FieldType
                Case ExtractFieldType.TypeString, ExtractFieldType.TypeText, ExtractFieldType.TypeTime
                    Return "String"
                Case ExtractFieldType.TypeNumeric, ExtractFieldType.TypeInteger, ExtractFieldType.TypeSmallInt
                    Return "Int32"
                Case ExtractFieldType.TypeSingle, ExtractFieldType.TypeDouble
                    Return "Double"
                Case ExtractFieldType.TypeDecimal
                    Return "Decimal"
                Case ExtractFieldType.TypeDate, ExtractFieldType.TypeDateTime
                    Return "DateTime"
                Case ExtractFieldType.TypeBoolean
                    Return "Boolean"
                Case Else
                    Return "String"
            End Select
        End Get
    End Property
    Public ReadOnly Property ValueIsNumeric As Boolean
        Get
            ' Each listed field type falls into exactly one of the four ValueIs categories, and
            ' TypeTime counts as a date rather than a string.
            Select Case FieldType
                Case ExtractFieldType.TypeNumeric, ExtractFieldType.TypeInteger
                    Return True
                Case ExtractFieldType.TypeSmallInt
                    Return True
                Case ExtractFieldType.TypeSingle
                    Return True
                Case ExtractFieldType.TypeDecimal
                    Return True
                Case ExtractFieldType.TypeDouble
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property ValueIsString As Boolean
        Get
            Select Case FieldType
                Case ExtractFieldType.TypeString, ExtractFieldType.TypeText
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property ValueIsDate As Boolean
        Get
            Select Case FieldType
                Case ExtractFieldType.TypeDate, ExtractFieldType.TypeTime, ExtractFieldType.TypeDateTime
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property ValueIsBoolean As Boolean
        Get
            Select Case FieldType
                Case ExtractFieldType.TypeBoolean
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public Property DotNetType As Type
        Get
            ' Unlisted field types default to String, matching the Case Else branches in
            ' EmbeddedType and DatabaseParameterValue.
            Select Case FieldType
                Case ExtractFieldType.TypeString, ExtractFieldType.TypeText
                    Return GetType(String)
                Case ExtractFieldType.TypeNumeric, ExtractFieldType.TypeInteger
                    Return GetType(Integer)
                Case ExtractFieldType.TypeSmallInt
                    Return GetType(Short)
                Case ExtractFieldType.TypeSingle
                    Return GetType(Single)
                Case ExtractFieldType.TypeDecimal
                    Return GetType(Decimal)
                Case ExtractFieldType.TypeDouble
                    Return GetType(Double)
                Case ExtractFieldType.TypeDate, ExtractFieldType.TypeTime, ExtractFieldType.TypeDateTime
                    Return GetType(Date)
                Case ExtractFieldType.TypeBoolean
                    Return GetType(Boolean)
                Case Else
                    Return GetType(String)
            End Select
        End Get
        Set(value As Type)
            ' The reverse mapping is not one-to-one: Date always becomes TypeDateTime and Integer
            ' becomes TypeInteger. So a TypeDate, TypeTime or TypeNumeric field that is set back
            ' to its own DotNetType ends up with a different FieldType.
            If value Is GetType(String) Then
                FieldType = ExtractFieldType.TypeString
            ElseIf value Is GetType(Integer) Then
                FieldType = ExtractFieldType.TypeInteger
            ElseIf value Is GetType(Short) Then
                FieldType = ExtractFieldType.TypeSmallInt
            ElseIf value Is GetType(Single) Then
                FieldType = ExtractFieldType.TypeSingle
            ElseIf value Is GetType(Decimal) Then
                FieldType = ExtractFieldType.TypeDecimal
            ElseIf value Is GetType(Double) Then
                FieldType = ExtractFieldType.TypeDouble
            ElseIf value Is GetType(Date) Then
                FieldType = ExtractFieldType.TypeDateTime
            ElseIf value Is GetType(Boolean) Then
                FieldType = ExtractFieldType.TypeBoolean
            Else
                FieldType = ExtractFieldType.TypeString
            End If
        End Set
    End Property

End Class
