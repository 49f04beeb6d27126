Imports Chilkat
'Class to load and translate an EML file
Public Class clsDocumentOutlookToEML
    Sub New()
        GemBox.Email.ComponentInfo.SetLicense("YOUR-GEMBOX-EMAIL-LICENSE-KEY")
    End Sub
    'Task: Save a message given as mime text to an msg file
    'Returns the path to the stored file
    Public Function SaveMessageFromMime(Mime As String, FileName As String) As String
        ' Returns the file name on success. Every failure comes back as a string starting with
        ' "Error: " instead of an exception, so callers must check for that prefix.
        Try
            If Not String.IsNullOrEmpty(Mime) Then
                Dim EML As New Chilkat.Email
                If EML.SetFromMimeText(Mime) Then
                    'Fix the EML
                    Dim QueuedMessage As New clsQueuedMessageNew
                    'Make sure we have all the nice html inlined as attachments etc.
                    'This also fixes a leading space in the subject
                    QueuedMessage.CheckMime(EML, Nothing, True)
                    'Remove this field as it is internal to the queue
                    EML.RemoveHeaderField("CKX-Bounce-Address")
                    ' The attached messages are collected before RemoveAttachedMessages runs,
                    ' because after that call GetAttachedMessage has nothing left to return.
                    If EML.NumAttachedMessages > 0 Then
                        'Attached messages exist
                        'The Chilkat object does not retain those so we need to go around it
                        Dim AttachedEML As Chilkat.Email
                        Dim AttachedMessages As New List(Of Chilkat.Email)
                        'Get a list of attached messages
                        For N = 0 To EML.NumAttachedMessages - 1
                            AttachedEML = EML.GetAttachedMessage(N)
                            ' A Nothing attached message is skipped, so it is left out of the
                            ' output rather than failing the save.
                            If AttachedEML IsNot Nothing Then
                                'Make sure we also fix the mime in the attached parts
                                QueuedMessage.CheckMime(AttachedEML, Nothing, True)
                                AttachedMessages.Add(AttachedEML)
                            End If
                        Next
                        'Remove the messages
                        EML.RemoveAttachedMessages()
                        'Now add back the attachments
                        For Each AttachedEML In AttachedMessages
                            EML.AttachEmail(AttachedEML)
                        Next
                    End If

                    'Remove any existing file
                    FileName.KillFile()

                    '1. Try to save to file using Gembox
                    Dim ErrDescription = GemboxEMLToMsg(EML, FileName)

                    ' An empty string means GemBox succeeded, and only then is Independentsoft
                    ' skipped. If both fail, only the Independentsoft error text is reported.
                    If ErrDescription.Length > 0 Then
                        '2. On failure, try to save to file using Independentsoft library
                        ErrDescription = IndependentsoftEMLToMSG(EML, FileName)

                        If ErrDescription.Length > 0 Then
                            Return $"Error: {ErrDescription}"
                        End If
                    End If

                    Return FileName
                Else
                    Return "Error: Invalid mime text"
                End If
            Else
                Return "Error: No mime text specified"
            End If
        Catch
            Return $"Error: {Err.Description}"
        End Try
    End Function
    'Task: To convert an EMl to MSG using GemBox
    Private Function GemboxEMLToMsg(EML As Chilkat.Email, FileName As String) As String
        Try
            'Use GemBox to translate to MSG
            Dim Mime = EML.GetMime
            Dim Message As GemBox.Email.MailMessage
            'Use proper encoding
            If Mime.ContainsUnicode Then
                ' MIME text flagged by ContainsUnicode is loaded through ToStream; all other text
                ' goes through ToStreamASCII.
                Message = GemBox.Email.MailMessage.Load(Mime.ToStream, GemBox.Email.MailMessageFormat.Eml)
            Else
                Message = GemBox.Email.MailMessage.Load(Mime.ToStreamASCII, GemBox.Email.MailMessageFormat.Eml)
            End If
            Message.Save(FileName, GemBox.Email.MailMessageFormat.Msg)
            Return ""
        Catch
            ' Returns the error text instead of throwing, so the caller can fall back to the
            ' second library.
            Return Err.Description
        End Try
    End Function
    'Task: To convert an EMl to MSG using Independentsoft
    Private Function IndependentsoftEMLToMSG(EML As Chilkat.Email, FileName As String) As String
        Try
            ' Independentsoft parses the raw MIME bytes rather than the text, then builds the MSG
            ' from the parsed message.
            Dim MessageMime As New Independentsoft.Email.Mime.Message(EML.GetMimeBinary)
            Dim MessageMSG As New Independentsoft.Msg.Message(MessageMime)
            MessageMSG.Save(FileName)
            Return ""
        Catch
            Return Err.Description
        End Try
    End Function
    'Task: Returns an eml loaded as mime text if successful. Empty if not
    Default Public ReadOnly Property GetMime(FilePath As String) As String
        Get
            ' This is the default property, so obj(path) calls it. An empty path, a missing file
            ' or a load error all give an empty string, never Nothing.
            Try
                If Not String.IsNullOrEmpty(FilePath) AndAlso IO.File.Exists(FilePath) Then
                    Dim EML As GemBox.Email.MailMessage = GemBox.Email.MailMessage.Load(FilePath)
                    Dim MIMEStream As New IO.MemoryStream
                    EML.Save(MIMEStream, GemBox.Email.MailMessageFormat.Eml)
                    MIMEStream.Position = 0
                    ' The stream is decoded as ASCII, so any non-ASCII bytes in the saved EML
                    ' become "?" in the returned text.
                    Dim ASCIIString As String = New IO.StreamReader(MIMEStream, System.Text.Encoding.ASCII).ReadToEnd()
                    Return ASCIIString
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    'Task: Returns an msg loaded as mime text if successful. Empty if not
    Public ReadOnly Property GetMimeBinary(Content As Byte()) As String
        Get
            Try
                ' A Nothing array gives an empty string. Any other array goes to GemBox, and a
                ' load error there also gives an empty string.
                If Not Content Is Nothing Then
                    Dim MSG As GemBox.Email.MailMessage = GemBox.Email.MailMessage.Load(Content.ByteArrayToMemoryStream, GemBox.Email.MailMessageFormat.Msg)
                    Dim MIMEStream As New IO.MemoryStream
                    MSG.Save(MIMEStream, GemBox.Email.MailMessageFormat.Eml)
                    MIMEStream.Position = 0
                    Dim ASCIIString As String = New IO.StreamReader(MIMEStream, System.Text.Encoding.ASCII).ReadToEnd()
                    Return ASCIIString
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    'Task: Returns a Chilkat EML class if successful. NULL if fails
    Public ReadOnly Property GetEML(FilePath As String) As Chilkat.Email
        Get
            Try
                ' Goes through the default property above, so an unreadable file ends as Nothing
                ' here.
                Dim Mime = Me.GetMime(FilePath)
                If Mime.Length > 0 Then
                    'Create Chilkat EML class
                    Dim ChilkatEML As New Chilkat.Email
                    ChilkatEML.SetFromMimeText(Mime)
                    ChilkatEML.ApplyFixups("FixRelated")
                    ' The internal queue header is dropped here, as it is in SaveMessageFromMime.
                    ChilkatEML.RemoveHeaderField("CKX-Bounce-Address")
                    Mime = ""
                    Return ChilkatEML
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    'Task: Returns a Chilkat MSG class if successful. NULL if fails
    Public ReadOnly Property GetEMLBinary(Content As Byte()) As Chilkat.Email
        Get
            Try
                ' Works like GetEML but starts from MSG bytes. The result is a Chilkat Email built
                ' from MIME text.
                Dim Mime = Me.GetMimeBinary(Content)
                If Mime.Length > 0 Then
                    'Create Chilkat EML class
                    Dim ChilkatEML As New Chilkat.Email
                    ChilkatEML.SetFromMimeText(Mime)
                    ChilkatEML.ApplyFixups("FixRelated")
                    ChilkatEML.RemoveHeaderField("CKX-Bounce-Address")
                    Mime = ""
                    Return ChilkatEML
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property
End Class
