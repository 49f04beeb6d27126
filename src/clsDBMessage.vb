' Stores an incoming message copied from a queued message detail, and supports splitting very
' large MIME text into chunk records. The constructor fills the record and builds Key.
' NeedsChunking tells a caller when the MIME is too long, and GetChunks cuts it into pieces. Each
' piece can go into a clsDBMessageChunk that links back to this record through MessageStoreId.
' AssignToQueryMessage copies the stored values into a clsDBMessageStoreMessage.
Imports Newtonsoft.Json

''' <summary>
''' A chunk copies its parent's identifiers, with MessageStoreId taken from the parent's _id. _id,
''' Index and Data are left for the caller to set.
''' </summary>
Public Class clsDBMessageChunk        
    Public Property _id As String
    Public Property SolutionId As String
    Public Property MessageStoreId As String
    Public Property AutomationId As String
    Public Property MessageSourceId As String
    Public Property FolderId As String
    Public Property Index As Integer
    Public Property Data As String

    Public Sub New(ThisDocument As clsDBMessage)
        SolutionId = ThisDocument.SolutionId
        MessageStoreId = ThisDocument._id
        AutomationId = ThisDocument.AutomationId
        MessageSourceId = ThisDocument.MessageSourceId
        FolderId = ThisDocument.FolderId
    End Sub

End Class

Public Class clsDBMessage

    Public Property _id As String
    Public Property Key As String
    Public Property SolutionId As String
    Public Property MessageSourceId As String
    Public Property IncomingUid As String
    Public Property FolderId As String
    Public Property ConversationId As String
    Public Property Subject As String
    Public Property SentFrom As String
    Public Property SentTo As String
    Public Property Importance As String
    Public Property MessageDate As Date
    Public Property MessageFlags As Integer = 0
    Public Property MessageSize As Integer
    Public Property AutomationId As String
    Public Property AutomationPending As Boolean = True
    Public Property AutomationSuccess As Boolean
    Public Property AutomationError As String = ""
    Public Property AutomationReturnValue As String = ""
    Public Property AutomationDate As Date
    Public Property AutomationExecutionTime As Long
    Public Property Attachments As Boolean
    Public Property AttachmentNames As String = ""
    Public Property ValidatePending As Integer
    Public Property ValidateExpires As Date
    Public Property Keywords As String
    Public Property Mime As String

    'Attempt to chunk MIME                  
    Public Property MimeChunks As Integer

    ''' <summary>
    ''' True only when Mime is strictly longer than 10,000,000 characters; a length of exactly
    ''' 10,000,000 returns False.
    ''' </summary>
    Public ReadOnly Property NeedsChunking As Boolean
        Get
            If Mime.Length > 10000000 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub New(ThisMessage As clsQueuedMessageDetail)
        ' When ThisMessage is Nothing, every property keeps its default, for example MessageFlags
        ' 0 and AutomationPending True.
        If ThisMessage IsNot Nothing Then
            _id = ThisMessage._id
            SolutionId = ThisMessage.SolutionId
            MessageSourceId = ThisMessage.MessageSourceId
            AutomationId = ThisMessage.AutomationId
            IncomingUid = ThisMessage.IncomingUid
            ' FolderId goes through BlankStringIfNull, unlike the other copied strings.
            FolderId = BlankStringIfNull(ThisMessage.FolderId)
            ConversationId = ThisMessage.ConversationId

            Subject = ThisMessage.Subject
            SentFrom = ThisMessage.SentFrom
            SentTo = ThisMessage.SentTo
            Importance = ThisMessage.Importance
            MessageDate = ThisMessage.MessageDate
            MessageSize = ThisMessage.MessageSize
            Attachments = ThisMessage.Attachments
            AttachmentNames = ThisMessage.AttachmentNames

            Keywords = ThisMessage.Keywords

            Mime = ThisMessage.Mime
            ' Key joins the source id and the incoming uid with no separator, so "S1" and "42"
            ' give "S142".
            Key = $"{MessageSourceId}{IncomingUid}"
        End If
    End Sub

    Public Sub AssignToQueryMessage(ThisMessage As clsDBMessageStoreMessage)

        ThisMessage.AttachmentNames = AttachmentNames
        ThisMessage.Attachments = Attachments
        ThisMessage.AutomationDate = AutomationDate
        ' The error text goes to AutomationErrorValue. The target's AutomationError flag is set
        ' further down.
        ThisMessage.AutomationErrorValue = AutomationError
        ThisMessage.AutomationId = AutomationId
        ThisMessage.AutomationPending = AutomationPending
        ThisMessage.AutomationReturnValue = AutomationReturnValue
        ThisMessage.AutomationSuccess = AutomationSuccess

        ThisMessage.Importance = Importance
        ThisMessage.IncomingUid = IncomingUid
        ThisMessage.MessageDate = MessageDate
        ThisMessage.MessageFlags = MessageFlags
        ThisMessage.MessageSize = MessageSize
        ThisMessage.MessageSourceId = MessageSourceId
        ThisMessage.SentTo = SentTo
        ThisMessage.SentFrom = SentFrom
        ThisMessage.SolutionId = SolutionId
        ThisMessage.Subject = Subject
        ThisMessage._id = _id

        ' The flag is set to True only when there is error text. With no text it is left as the
        ' target already had it.
        If Not String.IsNullOrEmpty(AutomationError) Then ThisMessage.AutomationError = True

        ThisMessage.Mime = Mime


    End Sub

    ''' <summary>
    ''' Splits Mime into consecutive pieces of at most chunkSize characters. For a length of 25 and
    ''' a chunkSize of 10, it makes 3 chunks of 10, 10 and 5 characters, starting at 0, 10 and 20.
    ''' An empty Mime gives an empty list.
    ''' </summary>
    Public Function GetChunks(chunkSize As Integer) As List(Of String)
        Try
            Dim total As Integer = Mime.Length
            ' Decimal division keeps the fraction, so Ceiling rounds 2.5 up to 3. A chunkSize of 0
            ' throws here and ends in the Catch.
            Dim chunkCount As Integer = Math.Ceiling(CDec(total) / chunkSize)
            Dim results As New List(Of String)()
            Dim remaining As Integer = total

            For i = 0 To chunkCount - 1
                ' Only the last chunk can be shorter than chunkSize, because remaining falls below
                ' chunkSize only at the end.
                Dim currentChunkLength As Integer = Math.Min(remaining, chunkSize)
                Dim start As Integer = chunkSize * i
                results.Add(Mime.Substring(start, currentChunkLength))
                remaining -= currentChunkLength
            Next

            Return results
        Catch ex As Exception
            ' Any exception is reported through SystemError, and the caller receives Nothing
            ' instead of a list.
            Call SystemError("clsDBMessage.GetChunks", "")
            Return Nothing
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function


End Class
