' Holds the parsed header details of one queued message together with its raw MIME, and ToString
' writes them as JSON. The JsonIgnore members are derived or working values left out of that JSON.
' ConversationId and EmailsForKeywords are computed on each read from SentFrom, SentTo, SolutionId
' and Subject.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class clsQueuedMessageDetail
    Public Property _id As String = ""
    Public Property SolutionId As String = ""
    Public Property MessageSourceId As String = ""
    Public Property AutomationId As String = ""
    Public Property FolderId As String = ""
    Public Property IncomingUid As String = ""
    Public Property ValidateActionId As String = ""
    Public Property ValidatePending As Integer
    Public Property ValidateExpires As Date
    Public Property ValidateResults As clsQueuedMessageValidated
    Public Property Subject As String = ""
    Public Property SentFrom As String = ""
    Public Property SentTo As String = ""
    Public Property Importance As String = ""
    Public Property MessageDate As Date = Now.ToUniversalTime
    Public Property MessageSize As Integer
    Public Property Attachments As Boolean
    Public Property AttachmentNames As String = ""
    Public Property SubCall As Boolean
    Public Property Debug As Integer
    Public Property DebugClientId As String
    Public Property Keywords As String = ""
    Public Property Mime As String = ""
    <JsonIgnore> Public Property RootAutomationId As String
    <JsonIgnore> Public Property RelatedItems As Boolean
    <JsonIgnore> Public ReadOnly Property ConversationId As String
        Get
            ' Passes the sender and recipients to clsMessageRecipients as one comma-joined list.
            ' Any exception gives an empty string and is not propagated.
            Try
                Return New clsMessageRecipients($"{SentFrom},{SentTo}").ConversationId(SolutionId, Subject)
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore> Public Property BodyForKeywords As String
    <JsonIgnore>
    Public ReadOnly Property EmailsForKeywords As String
        Get
            Try
                Dim ForKeywords As String = ""
                If Not String.IsNullOrEmpty(SentFrom) Then
                    ForKeywords = SentFrom
                End If
                If Not String.IsNullOrEmpty(SentTo) AndAlso SentFrom <> SentTo Then
                    If ForKeywords.Length > 0 Then
                        ForKeywords &= "," & SentTo
                    Else
                        ForKeywords = SentTo
                    End If
                End If
                If ForKeywords.Length = 0 Then Return ""
                'just emails
                ForKeywords = ForKeywords.Replace("<", "")
                ForKeywords = ForKeywords.Replace(">", "")
                ForKeywords = ForKeywords.Replace("(", "")
                ForKeywords = ForKeywords.Replace(")", "")
                ForKeywords = ForKeywords.Replace("""", "")
                ForKeywords = ForKeywords.Replace("'", "")
                ForKeywords = ForKeywords.Replace(" ", ",")
                Return ForKeywords.ToLower

            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sets every string that the JSON writes to empty and stamps MessageDate with the current UTC
    ''' time. DebugClientId and the ignored RootAutomationId and BodyForKeywords remain Nothing.
    ''' </summary>
    Public Sub New()
        _id = ""
        SolutionId = ""
        MessageSourceId = ""
        AutomationId = ""
        FolderId = ""
        IncomingUid = ""
        ValidateActionId = ""
        Subject = ""
        SentFrom = ""
        SentTo = ""
        Importance = ""
        AttachmentNames = ""
        Keywords = ""
        Mime = ""
        MessageDate = Now.ToUniversalTime 'GMT
    End Sub
    Public Overrides Function ToString() As String
        ' Uses the standard JsonSettings, unlike the compressed settings used for the queue stats.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
