' Holds the settings for one field-extraction step. They say where the text comes from (a built-in
' field, a JSON path, a text range, or look-for and until markers), how the result is trimmed,
' typed, validated and stored, and whether it calls a repeating block. The range coordinates are
' ignored by both JSON and LiteDB storage. They are persisted only through ExtractRangePosition as
' a comma-separated string, which fills them again on load. ActionDescription builds a marked-up
' summary of these settings. FieldTypeName and FieldActualType turn the integer FieldType into a
' label and a .NET type, and ToString serializes the whole object with the shared JSON settings.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionExtractField

    ''' <summary>
    ''' Given a fresh TGlobals.UniqueKey in the constructor, and, unlike the ignored members below,
    ''' written out by both serializers.
    ''' </summary>
    Public Property _id As String

    ''' <summary>
    ''' Selection values are runtime-only; nothing in this class reads or sets them, and they are
    ''' never saved.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public SelectionStart As Integer
    <JsonIgnore>
    <BsonIgnore>
    Public SelectionLength As Integer
    <JsonIgnore>
    <BsonIgnore>
    Public SelectionChanged As Boolean

    ''' <summary>
    ''' The four range coordinates are not stored themselves; ExtractRangePosition packs them into
    ''' one string for storage and unpacks them when it is set.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public ExtractRangeLeft As Integer

    <JsonIgnore>
    <BsonIgnore>
    Public ExtractRangeTop As Integer

    <JsonIgnore>
    <BsonIgnore>
    Public ExtractRangeRight As Integer

    <JsonIgnore>
    <BsonIgnore>
    Public ExtractRangeBottom As Integer


    Public Property ClassName As String
    Public Property ClassDesc As String
    ''' <summary>
    ''' Excluded from storage, so a loaded object keeps only the value the constructor gives it.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String

    Public Property Name As String
    Public Property ExtractFrom As String

    Public Property ExtractBuiltIn As Boolean
    Public Property ExtractBuiltInField As String

    Public Property ExtractJson As Boolean
    Public Property ExtractJsonPath As String

    Public Property ExtractRange As Boolean

    Public Property ExtractJsonArray As Boolean

    Public Property StartFromLastExtractPoint As Integer
    Public Property LookFor As String
    Public Property ThenLookFor As String
    Public Property StartAfterLookFor As Integer
    Public Property CaseSensitive As Boolean

    Public Property Until_EndOfLine As Boolean
    Public Property Until_EndOfBody As Boolean
    Public Property Until_NextBlankLine As Boolean
    Public Property Until_AnyChars As Boolean
    Public Property Until_ThisMany As Boolean
    Public Property Until_TheseWords As Boolean
    Public Property Until_EndTag As Boolean

    Public Property UntilAnyOfTheseChars As String
    Public Property UntilThisManyChars As Integer
    Public Property UntilTheseWords As String

    Public Property ExtractMask As Boolean
    Public Property TrimBlanks As Boolean
    Public Property RemoveFirstXChars As Integer
    Public Property RemoveLastXChars As Integer

    Public Property FieldType As Integer
    Public Property FieldTypeDecimalPlaces As Integer

    Public Property InsertInto As String
    Public Property InsertFieldName As String
    Public Property MaxLength As Integer
    Public Property KeyExists As Boolean

    Public Property DefaultValue As String
    Public Property ChangeCase As Integer

    Public Property Validate As Boolean
    Public Property ValidateOption As Integer
    Public Property ValidateLow As Decimal
    Public Property ValidateHigh As Decimal
    Public Property ValidateList As String
    Public Property ValidateAction As Integer

    Public Property Block As Boolean
    Public Property BlockCallAutomationId As String
    Public Property BlockCallAutomationName As String
    Public Property BlockCallWithBody As String

    Public Property HelperMessage As String

    ''' <summary>
    ''' The getter joins the coordinates in left, top, right, bottom order, e.g. Left 3, Top 2,
    ''' Right 10, Bottom 5 gives "3,2,10,5"; the setter expects the same order.
    ''' </summary>
    Public Property ExtractRangePosition As String
        Get
            Return String.Format("{0},{1},{2},{3}", ExtractRangeLeft, ExtractRangeTop, ExtractRangeRight, ExtractRangeBottom)
        End Get
        Set(value As String)
            ' A null or empty string resets all four coordinates to zero rather than leaving old
            ' values.
            If Not String.IsNullOrEmpty(value) Then
                Dim parts As List(Of String) = value.SplitToList(",", False)
                ' If the string has fewer than four parts, indexing the list throws and the empty
                ' Catch swallows it. Coordinates assigned before the missing part keep their new
                ' values and the rest keep their old ones, so "4,7" changes only Left and Top.
                Try
                    ExtractRangeLeft = parts(0).IntFromString
                    ExtractRangeTop = parts(1).IntFromString
                    ExtractRangeRight = parts(2).IntFromString
                    ExtractRangeBottom = parts(3).IntFromString
                    ' Reversed bounds are corrected rather than rejected. For "10,2,4,1", Right
                    ' becomes 11 and Bottom becomes 2. A right edge equal to the left edge is left
                    ' as it is.
                    If ExtractRangeRight < ExtractRangeLeft Then
                        ExtractRangeRight = ExtractRangeLeft + 1
                    End If
                    If ExtractRangeBottom < ExtractRangeTop Then
                        ExtractRangeBottom = ExtractRangeTop
                    End If
                Catch ex As Exception
                End Try
            Else
                ExtractRangeTop = 0
                ExtractRangeLeft = 0
                ExtractRangeRight = 0
                ExtractRangeBottom = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults make a new step look for text up to the end of the line and trim blanks. Every
    ''' string property is initialized, so the Length checks in ActionDescription do not meet
    ''' Nothing on a new object.
    ''' </summary>
    Public Sub New()
        ClassName = "ExtractField"
        ClassDesc = "Extract Field"
        ClassGroup = "Common"

        Name = ""
        ExtractFrom = ""

        ExtractBuiltInField = ""

        ExtractJsonPath = ""

        StartFromLastExtractPoint = 1
        LookFor = ""
        ThenLookFor = ""

        Until_EndOfLine = True

        'The other options
        UntilAnyOfTheseChars = " :;,.?!""%&()_-={}[]@~|<>/\`'"
        UntilThisManyChars = 5
        UntilTheseWords = ""

        TrimBlanks = True

        'Insert into table
        InsertInto = ""
        InsertFieldName = ""

        DefaultValue = ""

        ValidateList = ""

        BlockCallAutomationId = ""
        BlockCallAutomationName = ""
        BlockCallWithBody = ""

        HelperMessage = ""

        _id = TGlobals.UniqueKey

        ' Replaces the empty ExtractFrom set above; the default source is the Msg_Body placeholder
        ' wrapped in the TGlobals enclosing markers.
        ExtractFrom = $"{TGlobals.ReplaceEncloseStart}Msg_Body{TGlobals.ReplaceEncloseEnd}"
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim actionDesc As String = ""

            ' Only one source is described, in this order: built-in field first, then text range,
            ' then JSON path, then look-for text. Flags checked later are ignored once an earlier
            ' one is set.
            If ExtractBuiltIn Then
                actionDesc = TGlobals.MarkUp("Built In Field") & TGlobals.MarkUp(Me.ExtractBuiltInField, TGlobals.Theme.SyntaxColor.Param1)
            Else
                If ExtractRange Then
                    actionDesc = TGlobals.MarkUp("From") & TGlobals.MarkUp(Me.ExtractFrom, TGlobals.Theme.SyntaxColor.Param1) &
                        TGlobals.MarkUp("Text Range") & TGlobals.MarkUp($"({ExtractRangePosition})", TGlobals.Theme.SyntaxColor.Param1)
                Else
                    If Not ExtractJson Then
                        ' The "Repeating Block" label appears only in the look-for branch,
                        ' although the Call part further down depends on Block alone.
                        If Me.Block Then
                            actionDesc &= TGlobals.MarkUp("Repeating Block")
                        End If
                        actionDesc &= TGlobals.MarkUp("From") & TGlobals.MarkUp(Me.ExtractFrom, TGlobals.Theme.SyntaxColor.Param1)
                        ' LookFor is always quoted and shown, even when empty, while ThenLookFor
                        ' is shown only when it has text.
                        actionDesc &= TGlobals.MarkUp("Look For") & TGlobals.MarkUp(Me.LookFor.EncloseInQuotes, TGlobals.Theme.SyntaxColor.Param1)
                        If Me.ThenLookFor.Length > 0 Then
                            actionDesc &= TGlobals.MarkUp("Then") & TGlobals.MarkUp(Me.ThenLookFor.EncloseInQuotes, TGlobals.Theme.SyntaxColor.Param1)
                        End If
                    Else
                        actionDesc &= TGlobals.MarkUp("From") & TGlobals.MarkUp(Me.ExtractFrom, TGlobals.Theme.SyntaxColor.Param1)
                        actionDesc &= TGlobals.MarkUp("Json Path") & TGlobals.MarkUp(Me.ExtractJsonPath.EncloseInQuotesIfNotVar, TGlobals.Theme.SyntaxColor.Param1)
                        If ExtractJsonArray Then
                            actionDesc &= TGlobals.MarkUp("(All Array Items)", TGlobals.Theme.SyntaxColor.Param3)
                        End If
                    End If

                End If
            End If

            'The name of the variable to insert into 
            If Me.InsertInto.Length > 0 And Me.InsertFieldName.Length > 0 Then
                ' Shown only when both a target table and a field name are set.
                actionDesc &= TGlobals.MarkUp($"(Database {Me.InsertInto}.{Me.InsertFieldName})", TGlobals.Theme.SyntaxColor.Param2)
            End If

            'The Field Type
            actionDesc &= TGlobals.MarkUp($"({FieldTypeName})", TGlobals.Theme.SyntaxColor.Param2)

            ' The call is shown by automation name but is gated on the automation id, so an id
            ' without a name prints an empty label.
            If Me.Block AndAlso BlockCallAutomationId.Length > 0 Then
                actionDesc &= TGlobals.MarkUp("Call", TGlobals.Theme.SyntaxColor.IfBlock)
                actionDesc &= TGlobals.MarkUp(BlockCallAutomationName)
            End If

            'Assign To
            actionDesc &= TGlobals.MarkUpAssignTo(Name)

            Return actionDesc
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property DatabaseParameterName() As String
        Get
            ' Trimming comes before replacing, so outer spaces are dropped rather than turned into
            ' underscores; " Order Date " becomes "@Order_Date".
            Return "@" & InsertFieldName.Trim.Replace(" ", "_")
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property FieldTypeName As String
        Get
            ' Any FieldType value not listed is reported as "String", matching the fallback in
            ' FieldActualType.
            Select Case Me.FieldType
                Case ExtractFieldType.TypeString : Return "String"
                Case ExtractFieldType.TypeNumeric : Return "Number"
                Case ExtractFieldType.TypeDate : Return "Date"
                Case ExtractFieldType.TypeTime : Return "Time"
                Case ExtractFieldType.TypeDateTime : Return "DateTime"
                Case ExtractFieldType.TypeText : Return "Text"
                Case ExtractFieldType.TypeInteger : Return "Integer"
                Case ExtractFieldType.TypeDecimal : Return "Decimal"
                Case ExtractFieldType.TypeBoolean : Return "Boolean"
                Case ExtractFieldType.TypeSmallInt : Return "SmallInt"
                Case ExtractFieldType.TypeSingle : Return "Single"
                Case ExtractFieldType.TypeDouble : Return "Double"
                Case Else : Return "String"
            End Select
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property FieldActualType As Type
        Get
            ' 0=String;1=Number;2=Date;3=Time;4=DateTime;5=Text;6=Integer;7=Decimal;8=Boolean;9=SmallInt;10=Single(float);11=Double
            Select Case Me.FieldType
                ' Several labels share one runtime type: String and Text both map to
                ' System.String; Number and Decimal both map to Decimal; Date, Time and DateTime
                ' all map to DateTime.
                Case ExtractFieldType.TypeString, ExtractFieldType.TypeText : Return GetType(System.String)
                Case ExtractFieldType.TypeNumeric, ExtractFieldType.TypeDecimal : Return GetType(System.Decimal)
                Case ExtractFieldType.TypeDate, ExtractFieldType.TypeTime, ExtractFieldType.TypeDateTime : Return GetType(System.DateTime)
                Case ExtractFieldType.TypeInteger : Return GetType(System.Int32)
                Case ExtractFieldType.TypeBoolean : Return GetType(System.Boolean)
                Case ExtractFieldType.TypeSmallInt : Return GetType(System.Int16)
                Case ExtractFieldType.TypeSingle : Return GetType(System.Single)
                Case ExtractFieldType.TypeDouble : Return GetType(System.Double)
                Case Else : Return GetType(System.String)
            End Select
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ValidateTokensList As List(Of String)
        Get
            Dim items As List(Of String)

            ' ValidateList is stored as pipe-separated, URL-encoded tokens, so a token can hold an
            ' encoded pipe; "a|b%7Cc" yields the tokens "a" and "b|c". Any exception while
            ' splitting or decoding returns an empty list instead of failing.
            Try
                If Not String.IsNullOrEmpty(ValidateList) Then
                    items = ValidateList.SplitToList("|", False)
                    For i As Integer = 0 To items.Count - 1
                        items(i) = items(i).URLDecode
                    Next
                    ' A new list is built on each read, so changing it does not change
                    ' ValidateList.
                    Return items
                Else
                    Return New List(Of String)
                End If
            Catch
                Return New List(Of String)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Members marked JsonIgnore are left out, so the range shows up only as the
        ' ExtractRangePosition string.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
