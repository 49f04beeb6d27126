' Stores the options of a tokenize action and builds a marked-up summary of the ones that apply.
' The Sentences flag changes that summary: when set, the Unique flag, the four removal and
' stemming flags and IncludeCount are left out, and sorting by count is worded as keyword
' frequency. RemoveCommon and Unique default to True. ToString returns the JSON form.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionTokenize
    Public Property _id As String
    Public Property ClassName As String = "Tokenize"
    Public Property ClassDesc As String = "Tokenize"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "General"

    Public Property Text As String = ""
    Public Property RemoveCommon As Boolean = True
    Public Property RemoveEmailAndUrls As Boolean
    Public Property IncludeNumbers As Boolean
    Public Property Normalize As Boolean
    Public Property Unique As Boolean = True
    Public Property Stem As Boolean
    ''' <summary>
    ''' A value of zero or less leaves the Top label out of the description.
    ''' </summary>
    Public Property Top As Integer
    Public Property SortByCount As Boolean
    Public Property SortByWord As Boolean
    Public Property IncludeCount As Boolean
    Public Property Sentences As Boolean
    Public Property AssignTo As String = ""
    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim Desc As String = TGlobals.MarkUp(Text, TGlobals.Theme.SyntaxColor.Param1, False)
            If Sentences Then
                Desc += TGlobals.MarkUp("Into Sentences", "", False)
            End If
            ' Unique is shown only in word mode; setting it has no effect on the text while
            ' Sentences is True.
            If Not Sentences And Unique Then
                Desc += TGlobals.MarkUp("Unique", "", False)

            End If
            If Top > 0 Then
                Desc += TGlobals.MarkUp("Top", "", False) & TGlobals.MarkUp(Top.ToString, TGlobals.Theme.SyntaxColor.Param1, False)
            End If

            ' The removal, normalize and stem labels are shown only when splitting into words.
            If Not Sentences Then
                If RemoveCommon Then
                    Desc += TGlobals.MarkUp("(Remove Common Words)", TGlobals.Theme.SyntaxColor.Param2, False)
                End If
                If RemoveEmailAndUrls Then
                    Desc += TGlobals.MarkUp("(Remove Links)", TGlobals.Theme.SyntaxColor.Param2, False)
                End If
                If Normalize Then
                    Desc += TGlobals.MarkUp("(Normalize)", TGlobals.Theme.SyntaxColor.Param2, False)
                End If
                If Stem Then
                    Desc += TGlobals.MarkUp("(Stem)", TGlobals.Theme.SyntaxColor.Param2, False)
                End If
            End If

            ' SortByCount takes precedence, so when both sort flags are True only the count label
            ' appears and SortByWord is not shown.
            If SortByCount Then
                If Not Sentences Then
                    Desc += TGlobals.MarkUp("(Sort By Count)", TGlobals.Theme.SyntaxColor.Param2, False)
                Else
                    Desc += TGlobals.MarkUp("(Sort By Keyword Frequency)", TGlobals.Theme.SyntaxColor.Param2, False)
                End If

            ElseIf SortByWord Then
                Desc += TGlobals.MarkUp("(Sort By Word)", TGlobals.Theme.SyntaxColor.Param2, False)
            End If

            ' The count label also depends on word mode; with Sentences True it is left out even
            ' when IncludeCount is set.
            If IncludeCount And Not Sentences Then
                Desc += TGlobals.MarkUp("(Include Count)", TGlobals.Theme.SyntaxColor.Param2, False)
            End If

            ' The assignment target always comes last, after every option label.
            Desc += TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

            Return Desc
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
