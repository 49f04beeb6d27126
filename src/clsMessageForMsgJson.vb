' Turns a clsMessage into a flat object with List-typed properties that ToString serializes to
' JSON. SetFromMessage copies the scalar fields directly and hands each recipient collection to
' CopyRecipients and each attachment collection to CopyAttachments. Missing or empty recipient and
' attachment collections become Nothing rather than empty lists. A failure inside a helper nulls
' only that one list, while a failure elsewhere in SetFromMessage is passed to SystemError and
' leaves any fields not yet assigned at their prior values.
Imports Newtonsoft.Json

Public Class clsMessageForMsgJson
    Public Sub New()

    End Sub
    Public Property MessageId As String

    Public Property Subject As String

    Public Property Dated As Date

    Public Property BodyPlainText As String

    Public Property BodyHTML As String

    Public Property From As List(Of clsMessageRecipient)

    Public Property ToAddress As List(Of clsMessageRecipient)

    Public Property CC As List(Of clsMessageRecipient)

    Public Property BCC As List(Of clsMessageRecipient)

    Public Property Sender As List(Of clsMessageRecipient)

    Public Property ReplyTo As List(Of clsMessageRecipient)

    Public Property InReplyTo As List(Of clsMessageRecipient)

    Public Property References As String

    Public Property ReturnPath As String

    Public Property MessageHeaders As List(Of clsMessageHeaderValue)

    Public Property ContentType As String

    Public Property ContentTransferEncoding As String

    Public Property CharSet As String

    Public Property Language As String

    Public Property OrigDate As Date

    Public Property Size As Integer

    Public Property ReadReceipt As Boolean

    Public Property Importance As String

    Public Property Sensitivity As String

    Public Property Attachments As List(Of clsMessageForMsgJsonAttachment)
    Public Property RelatedItems As List(Of clsMessageForMsgJsonAttachment)

    Public Property SolutionId As String

    Public Property MessageSourceId As String

    Public Property AutomationId As String
    Public Property MessageStoreId As String
    ''' <summary>
    ''' Returns JSON built with the shared TGlobals.JsonSettings instead of the type name, so
    ''' logging or string concatenation yields the full message content.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
    ''' <summary>
    ''' Builds a new List from the source's Items and gives Nothing both for a null source and for a
    ''' Count of zero or less. Any exception during the loop also gives Nothing, so callers get the
    ''' whole list or none of it, never a partial list.
    ''' </summary>
    Private Function CopyRecipients(FromList As clsMessageRecipients) As List(Of clsMessageRecipient)
        Try
            If FromList Is Nothing OrElse FromList.Count <= 0 Then Return Nothing
            Dim ToList As New List(Of clsMessageRecipient)
            For Each MyRecipient As clsMessageRecipient In FromList.Items
                ToList.Add(MyRecipient)
            Next
            Return ToList
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates one clsMessageForMsgJsonAttachment per source item and fills Base64Data from the
    ''' item's Location through ReadFileToBase64. An exception on any single item, including while
    ''' reading its Location, discards the entire list through the Catch, which returns Nothing.
    ''' </summary>
    Private Function CopyAttachments(FromList As clsMessageAttachments) As List(Of clsMessageForMsgJsonAttachment)
        Try
            If FromList Is Nothing OrElse FromList.Count <= 0 Then Return Nothing
            Dim ToList As New List(Of clsMessageForMsgJsonAttachment)
            For Each MyAttach As clsMessageAttachment In FromList.Items
                Dim ToAttach As New clsMessageForMsgJsonAttachment
                ToAttach.Name = MyAttach.Name
                ToAttach.ContentType = MyAttach.ContentType
                ToAttach.Base64Data = MyAttach.Location.ReadFileToBase64
                ToAttach.RelatedContentID = MyAttach.RelatedContentID
                ToAttach.Size = MyAttach.Size


                ToList.Add(ToAttach)
            Next
            Return ToList
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fields are assigned in sequence, so an exception partway through keeps everything assigned
    ''' before it. A null EMessage fails on the first member access and goes straight to
    ''' SystemError.
    ''' </summary>
    Public Sub SetFromMessage(EMessage As clsMessage)
        Try
            With EMessage
                Me.MessageId = ._id
                Me.Subject = .Subject


                Me.From = CopyRecipients(.From)
                Me.ToAddress = CopyRecipients(.ToAddress)
                Me.CC = CopyRecipients(.CC)
                Me.BCC = CopyRecipients(.BCC)
                Me.Sender = CopyRecipients(.Sender)
                Me.ReplyTo = CopyRecipients(.ReplyTo)
                Me.InReplyTo = CopyRecipients(.InReplyTo)

                Me.References = .References
                Me.ReturnPath = .ReturnPath

                ' Headers are copied whenever the collection exists, so an empty header collection
                ' gives an empty list here, whereas empty recipient collections give Nothing.
                If .MessageHeaders IsNot Nothing Then
                    Me.MessageHeaders = New List(Of clsMessageHeaderValue)
                    For Each MyRecipient As clsMessageHeaderValue In .MessageHeaders.Items
                        Me.MessageHeaders.Add(MyRecipient)
                    Next
                End If

                Me.ContentType = .ContentType
                Me.ContentTransferEncoding = .ContentTransferEncoding
                Me.CharSet = .CharSet
                Me.Language = .Language


                Me.BodyPlainText = .BodyPlainText
                Me.BodyHTML = .BodyHTML

                Me.Dated = .Dated
                Me.OrigDate = .OrigDate

                Me.Size = .Size
                Me.ReadReceipt = .ReadReceipt
                Me.Importance = .Importance
                Me.Sensitivity = .Sensitivity

                ' RelatedItems goes through the same conversion as Attachments, so related items
                ' also carry Base64Data read from their Location.
                Me.Attachments = CopyAttachments(.Attachments)
                Me.RelatedItems = CopyAttachments(.RelatedItems)
                Me.SolutionId = .SolutionId
                Me.MessageSourceId = .MessageSourceId
                Me.AutomationId = .AutomationId
                Me.MessageStoreId = .MessageStoreId
            End With
        Catch ex As Exception
            SystemError("clsMessageForMsgJson", "")
        End Try
    End Sub
End Class
