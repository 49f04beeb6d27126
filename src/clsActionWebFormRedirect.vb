' Holds the settings of an action that redirects either to a new web form or to a URL, and builds
' a readable summary of them. RedirectToWebForm picks which of the two branches the summary shows,
' and ToString serializes the members not marked JsonIgnore to JSON.
Imports System.Text
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionWebFormRedirect
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String


    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String

    Public Property RedirectToWebForm As Boolean
    Public Property RedirectUrl As String
    Public Property DelaySeconds As Int32
    Public Property AllowBack As Boolean
    Public Property MessageSourceId As String
    Public Property MessageSourceName As String
    Public Property PopulateFields As List(Of clsKeyValuePair)
    Public Property AssignTo As String


    ''' <summary>
    ''' PopulateFields and DelaySeconds are not set here, so the list starts as Nothing and the
    ''' delay as zero.
    ''' </summary>
    Public Sub New()
        ClassName = "WebFormRedirect"
        ClassDesc = "Create Web Form Redirect"
        ClassGroup = "Flow"
        RedirectToWebForm = True
        RedirectUrl = ""
        AllowBack = True
        MessageSourceId = ""
        MessageSourceName = ""
        AssignTo = ""
        _id = TGlobals.UniqueKey
    End Sub


    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get

            Dim s = MarkUp("To", "")

            ' URL mode shows only RedirectUrl; MessageSourceName and PopulateFields are shown only
            ' when RedirectToWebForm is true.
            If Not RedirectToWebForm Then
                s &= MarkUpUnQuoted("URL", Theme.SyntaxColor.Param1) &
                                 MarkUp(RedirectUrl, Theme.SyntaxColor.Param2)
            Else
                s &= MarkUpUnQuoted("New Web Form", Theme.SyntaxColor.Param1) &
                                 MarkUp(MessageSourceName, Theme.SyntaxColor.Param2)

                If Not PopulateFields Is Nothing AndAlso PopulateFields.Count > 0 Then


                    s &= MarkUp("Pre-Populate", "")

                    Dim sb As New StringBuilder()
                    For Each cp In PopulateFields
                        If sb.Length > 0 Then
                            sb.Append(",")
                        End If
                        ' Pairs are written name first, the reverse of the spreadsheet summary, so
                        ' Name "Email" with Value "x" gives Email=x.
                        sb.Append($"{cp.Name}={cp.Value}")
                    Next
                    s &= MarkUp(sb.ToString(), Theme.SyntaxColor.AssignToColor)
                End If
            End If

            ' AssignTo is appended in both modes.
            s &= MarkUpAssignTo(AssignTo, "Assign To")

            Return s
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
