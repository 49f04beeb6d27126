' Describes a chat step that shows buttons, links or input fields and stores the user's reply in
' AssignTo. ActionDescription joins the summaries of the configured Buttons. The HTML indexer
' renders any list of fields as one Bootstrap card. Button and Link fields become clickable
' elements that send a message or open a URL. All other fields are collected into a form, laid out
' by clsBootStrapTemplate, with a Send button. One generated key ties together the ids of the
' card, the form and the Send button.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Class clsActionWebChatButton
    Property _id As String

    Property ClassName As String = "WebChatButton"
    Property ClassDesc As String = "Create Chat Input Request"
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Property ClassGroup As String = "Flow"

    Property Buttons As List(Of clsActionValidationSurveyField)

    Property AssignTo As String = ""

    Sub New()
        _id = UniqueKey
        ' Creating the list here means a newly built action never has Buttons set to Nothing.
        Buttons = New List(Of clsActionValidationSurveyField)
    End Sub

    <JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property ActionDescription As String
        Get
            Dim strMessage As String = ""

            For Each item In Buttons
                ' A comma marker goes only between items, so one button produces no separator and
                ' an empty list leaves just the assignment text.
                If strMessage.Length > 0 Then
                    strMessage &= MarkUp(",", "", False)
                End If
                strMessage &= item.ActionDescription
            Next

            strMessage &= MarkUpAssignTo(AssignTo, "Assign To")

            Return strMessage
        End Get
    End Property

    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Default ReadOnly Property HTML(Inputs As List(Of clsActionValidationSurveyField)) As String
        Get
            Try
                ' Stays Nothing unless at least one field is neither Button nor Link, so the form
                ' block is emitted only when such a field exists.
                Dim oParent As List(Of clsActionValidationSurveyField) = Nothing

                Dim objHTML As New StringBuilder

                ' A fresh key on each call keeps the ids unique per render; the form and Send
                ' button use it as fm_ and sb_ ids, and sendForm receives the bare key.
                Dim strID = UniqueKey

                objHTML.AppendLine("<!-- ThinkAutomation Redirect Start -->")

                objHTML.AppendLine($"<div id=""{strID}"" class=""card mt-1"">")
                objHTML.AppendLine("<div class=""card-body"">")
                For Each field In Inputs
                    If field.FieldType = "Button" Or field.FieldType = "Link" Then
                        ' Missing style defaults to "primary", and a missing Prompt falls back to
                        ' the field's own name as the text sent.
                        If field.Mask.Length = 0 Then field.Mask = "primary"
                        If field.Prompt.Length = 0 Then field.Prompt = field.FieldName
                        Select Case field.FieldType
                            Case "Button"
                                ' The prompt is first turned into a JSON string literal and then
                                ' HTML-encoded, so quotes survive inside the onclick attribute.
                                ' For example, He said "hi" becomes &quot;He said
                                ' \&quot;hi\&quot;&quot;.
                                objHTML.AppendLine($"<button type=""button"" class=""btn btn-outline-{WebUtility.HtmlEncode(field.Mask.ToLower)} btn-sm mb-1 me-1"" onclick=""sendMessage({WebUtility.HtmlEncode(JsonConvert.SerializeObject(field.Prompt))})"";>")
                                objHTML.AppendLine(HTMLEncode(field.FieldName))
                                objHTML.AppendLine("</button>")
                            Case "Link"
                                ' For links, Prompt is used as the target URL and FieldName as the
                                ' visible caption.
                                objHTML.AppendLine($"<a href=""{WebUtility.HtmlEncode(field.Prompt)}"" target=""_blank"" class=""btn btn-outline-{WebUtility.HtmlEncode(field.Mask.ToLower)} btn-sm mb-1 me-1"" role=""button"">{HTMLEncode(field.FieldName)}</a>")
                        End Select
                    Else
                        If oParent Is Nothing Then oParent = New List(Of clsActionValidationSurveyField)
                        oParent.Add(field)
                    End If
                Next

                If oParent IsNot Nothing Then
                    Dim ps As New clsBootStrapTemplateFields
                    ps.SurveyFields = oParent
                    Dim td As New clsBootStrapTemplate(ps)

                    objHTML.AppendLine($"<form id=""fm_{strID}"" class=""needs-validation"">")
                    ' The form body comes from the template built only from the collected
                    ' non-button fields.
                    objHTML.Append(td.FormFields)
                    objHTML.AppendLine($"<button id=""sb_{strID}"" type=""button"" class=""btn btn-primary btn-sm"" onclick=""sendForm('{strID}');"">Send</button>")
                    objHTML.AppendLine("</form>")
                End If

                objHTML.AppendLine("</div>")
                objHTML.AppendLine("</div>")

                objHTML.AppendLine("<!-- ThinkAutomation Redirect End -->")

                Return objHTML.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
