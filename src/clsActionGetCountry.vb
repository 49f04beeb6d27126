' Stores the settings of a country lookup action: the text to search for and, for each country
' field, the name of the variable to receive it. ActionDescription builds a marked-up summary that
' starts with the search text and "Set", then adds one "variable = field" fragment for each
' non-empty Assign property. ToString returns the JSON form produced with the shared TGlobals
' settings.
Imports LiteDB
Imports Newtonsoft.Json
Public Class clsActionGetCountry
    Public Property _id As String
    Public Property ClassName As String = "GetCountry"
    Public Property ClassDesc As String = "Country Lookup"
    ''' <summary>
    ''' JsonIgnore and BsonIgnore keep the group out of both JSON and LiteDB storage, so every
    ''' instance takes it from this initializer.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Location"

    Public Property SearchText As String = ""

    ''' <summary>
    ''' Each Assign property holds a variable name, and an empty string means the field is not
    ''' assigned; none may be Nothing, because ActionDescription reads .Length on all of them.
    ''' </summary>
    Public Property AssignNameTo As String = ""
    Public Property AssignAlpha2To As String = ""
    Public Property AssignAlpha3To As String = ""
    Public Property AssignDialCodeTo As String = ""

    Public Property AssignDialPrefixTo As String = ""
    Public Property AssignCurrencyTo As String = ""
    Public Property AssignNameFrTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            ' The fragments follow a fixed order (name, two-letter code, three-letter code,
            ' currency, dial code, dial prefix, French name) that differs from the declaration
            ' order, so moving a block changes the text shown.
            Dim Desc As String = TGlobals.MarkUp(SearchText, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("Set", "", False)
            ' AddComma collects the assignment fragments, and its length tells each later block
            ' whether a separator is needed first.
            Dim AddComma As String = ""
            If AssignNameTo.Length > 0 Then
                AddComma = TGlobals.MarkUp(AssignNameTo & " = " & "Country Name", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If
            If AssignAlpha2To.Length > 0 Then
                ' The separator goes only between fragments; with AssignNameTo "n" and
                ' AssignAlpha3To "c3" the result is "n = Country Name", ",", "c3 = Three Letter
                ' Code", with no leading or trailing comma.
                If AddComma.Length > 0 Then
                    AddComma += TGlobals.MarkUp(",", "", False)
                End If
                AddComma += TGlobals.MarkUp(AssignAlpha2To & " = " & "Code", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If
            If AssignAlpha3To.Length > 0 Then
                If AddComma.Length > 0 Then
                    AddComma += TGlobals.MarkUp(",", "", False)
                End If
                AddComma += TGlobals.MarkUp(AssignAlpha3To & " = " & "Three Letter Code", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If
            If AssignCurrencyTo.Length > 0 Then
                If AddComma.Length > 0 Then
                    AddComma += TGlobals.MarkUp(",", "", False)
                End If
                AddComma += TGlobals.MarkUp(AssignCurrencyTo & " = " & "Currency Code", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If
            If AssignDialCodeTo.Length > 0 Then
                If AddComma.Length > 0 Then
                    AddComma += TGlobals.MarkUp(",", "", False)
                End If
                AddComma += TGlobals.MarkUp(AssignDialCodeTo & " = " & "Dial Code", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If
            If AssignDialPrefixTo.Length > 0 Then
                If AddComma.Length > 0 Then
                    AddComma += TGlobals.MarkUp(",", "", False)
                End If
                AddComma += TGlobals.MarkUp(AssignDialPrefixTo & " = " & "Dial Prefix", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If
            If AssignNameFrTo.Length > 0 Then
                If AddComma.Length > 0 Then
                    AddComma += TGlobals.MarkUp(",", "", False)
                End If
                AddComma += TGlobals.MarkUp(AssignNameFrTo & " = " & "Country Name (French)", TGlobals.Theme.SyntaxColor.AssignToColor, False)
            End If

            ' When every Assign property is empty, only the search text and "Set" are returned.
            Return Desc & AddComma

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
