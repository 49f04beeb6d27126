' Holds the settings for a web spider action, stored through LiteDB and serialised with
' Newtonsoft.Json. The constructor gives each instance a unique key, ActionDescription builds a
' marked-up summary of the start URL, the optional filters and the assignment targets, and
' ToString returns the JSON form.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionSpider


    Public Property _id As String


    Public Property ClassName As String = "Spider"
    Public Property ClassDesc As String = "Web Spider"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Web"


    Public Property URL As String = ""
    Public Property AvoidPatterns As String = ""
    Public Property ReturnAs As Integer
    Public Property ChopAtQuery As Boolean = True
    Public Property MaxURLs As Integer = 2000
    Public Property OnlyModifiedSince As String = ""

    Public Property AssignTo As String = ""
    Public Property AssignOutboundLinksTo As String = ""

    Public Sub New()

        _id = TGlobals.UniqueKey

    End Sub

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescription As String
            Dim strReturnLabel As String = ""
            ' ReturnAs picks the label for the main result: 1 labels it CSV, 2 labels it JSON, and
            ' any other value, including the default 0, leaves the label empty.
            Select Case ReturnAs
                Case 1
                    strReturnLabel = "Assign CSV To"
                Case 2
                    strReturnLabel = "Assign JSON To"
            End Select

            strDescription = TGlobals.MarkUp("URL") & TGlobals.MarkUp(URL, TGlobals.Theme.SyntaxColor.Param1)

            ' AvoidPatterns must not be Nothing, since Length is read on it directly; an empty
            ' value adds no avoid section.
            If AvoidPatterns.Length > 0 Then
                strDescription &= TGlobals.MarkUp("Avoid") & TGlobals.MarkUp(AvoidPatterns, TGlobals.Theme.SyntaxColor.Param2)
            End If

            If Not String.IsNullOrEmpty(OnlyModifiedSince) Then
                strDescription &= TGlobals.MarkUp("Only Modified Since") & TGlobals.MarkUp(OnlyModifiedSince, TGlobals.Theme.SyntaxColor.Param3)
            End If

            strDescription &= TGlobals.MarkUpAssignTo(AssignOutboundLinksTo, "Assign Outbound Links To")
            ' The main result target is shown last, under the label chosen by ReturnAs.
            strDescription &= TGlobals.MarkUpAssignTo(AssignTo, strReturnLabel)

            Return strDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
