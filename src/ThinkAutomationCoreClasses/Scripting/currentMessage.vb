' Exposes one clsMessage to scripts: they can read its headers, attachments, addresses, bodies and
' metadata, write to its logs, register temporary files, and read or assign named values. The
' constructor copies headers, attachments and related items once into plain lists of
' currentMessageHeader and currentMessageAttachment, so those lists show the message as it was at
' construction. Most other members read or write the wrapped message live on each call.
' Named-value lookups try an extracted field first, then a variable, then field-name replacement.
' The typed getters and setters convert through strings.
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports System.ComponentModel

Namespace Global.ThinkAutomationCoreClasses.Scripting
Public Class currentMessage
    ''' <summary>
    ''' The wrapped message, assigned only in the constructor; every member except TempPath
    ''' delegates to it.
    ''' </summary>
    Private ReadOnly ThisMessage As clsMessage

    Public Sub New(ForMessage As clsMessage)
        ' The whole constructor sits in one Try with an empty Catch. The three lists are created
        ' before any loop, so if a loop throws they stay non-null but may hold only the items
        ' copied so far.
        Try
            ThisMessage = ForMessage
            _Attachments = New List(Of currentMessageAttachment)
            _RelatedItems = New List(Of currentMessageAttachment)
            _MessageHeaders = New List(Of currentMessageHeader)

            For Each Head As Global.ThinkAutomationCoreClasses.ThinkAutomation.clsMessageHeaderValue In ThisMessage.MessageHeaders.Items
                Dim mHeader = New currentMessageHeader(Head.Header, Head.Value)
                MessageHeaders.Add(mHeader)
            Next

            For Each Attach As clsMessageAttachment In ThisMessage.Attachments.Items
                ' Copies name, content type, location and size into a read-only object, so later
                ' changes to the message's attachment collection are not seen through Attachments.
                Dim mAttach = New currentMessageAttachment(Attach.Name, Attach.ContentType, Attach.Location, Attach.Size)
                Attachments.Add(mAttach)
            Next

            For Each Related As clsMessageAttachment In ThisMessage.RelatedItems.Items
                Dim mItem = New currentMessageAttachment(Related.Name, Related.ContentType, Related.Location,
                                                         Related.Size)
                RelatedItems.Add(mItem)
            Next
        Catch
        End Try
    End Sub

    <Description("Add a line to the Automation log.")>
    Public Sub AddToLog(Message As String)
        ' Null or empty text is dropped silently rather than logged. The second AddLog argument is
        ' False here and True in AddErrorToLog, which is what separates the two logs.
        If Not String.IsNullOrEmpty(Message) Then
            ThisMessage.AddLog(Message, False, False)
        End If
    End Sub

    <Description("Add a line to the Automation error log.")>
    Public Sub AddErrorToLog(ErrorMessage As String)
        If Not String.IsNullOrEmpty(ErrorMessage) Then
            ThisMessage.AddLog(ErrorMessage, True, False)
        End If
    End Sub

    <Description("Writes data to the output window during script debugging.")>
    Public Sub DebugPrint(Data As Object)
        If Data IsNot Nothing Then
            ThisMessage.DebugPrint(Data)
        End If
    End Sub

    Public Property LoggingLevel As Integer
        Get
            Return ThisMessage.LogLevel
        End Get
        Set(value As Integer)
            ' Clamps to the range 0 to 3 before storing: setting 5 stores 3, and setting -2 stores
            ' 0.
            If value < 0 Then value = 0
            If value > 3 Then value = 3
            ThisMessage.LogLevel = value
        End Set
    End Property

    Public ReadOnly Property AutomationName As String
        Get
            ' Returns an empty string rather than Nothing when no automation is attached;
            ' SolutionName follows the same rule.
            If ThisMessage.Automation IsNot Nothing Then
                Return ThisMessage.Automation.Name
            End If

            Return ""
        End Get
    End Property

    Public ReadOnly Property AutomationId As String
        Get
            Return ThisMessage.AutomationId
        End Get
    End Property

    Public ReadOnly Property SolutionName As String
        Get
            If ThisMessage.Solution IsNot Nothing Then Return ThisMessage.Solution.Name
            Return ""
        End Get
    End Property

    Public ReadOnly Property SolutionEmail As String
        Get
            Try
                If ThisMessage.Solution IsNot Nothing _
                    Then
                    ' An empty contact email falls back to LocalSettings.Settings.EmailSendTo. A
                    ' Nothing ContactEmail makes .Length throw, and the Catch then returns an
                    ' empty string.
                    If ThisMessage.Solution.ContactEmail.Length > 0 Then Return ThisMessage.Solution.ContactEmail

                    Return LocalSettings.Settings.EmailSendTo
                End If

                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property SolutionRootPath As String
        Get
            ' Without a solution this falls back to the message's own TempPath, which differs from
            ' this class's TempPath property that reads LocalSettings.
            If ThisMessage.Solution IsNot Nothing _
                Then Return ThisMessage.Solution.DocumentRoot

            Return ThisMessage.TempPath
        End Get
    End Property


    Public ReadOnly Property SolutionId As String
        Get
            Return ThisMessage.SolutionId
        End Get
    End Property

    Public ReadOnly Property TempPath As String
        Get
            Return LocalSettings.TempPath
        End Get
    End Property

    <Description(
         "Add a file to the temporary files list. Temporary files will be removed on completion of the Automation for the current message.")>
    Public Sub AddTempFile(FileName As String)
        ' Passes the name straight through with no null check or Try, so any exception from
        ' AddToTempFiles reaches the script.
        ThisMessage.AddToTempFiles(FileName)
    End Sub

    ''' <summary>
    ''' Backed by the list built in the constructor. It is a separate List, so a script adding or
    ''' removing items does not touch the message's own header collection.
    ''' </summary>
    Public ReadOnly Property MessageHeaders As List(Of currentMessageHeader)

    Public ReadOnly Property Attachments As List(Of currentMessageAttachment)

    Public ReadOnly Property RelatedItems As List(Of currentMessageAttachment)

    Public ReadOnly Property MessageId As String
        Get
            ' Reads the message's _id member directly.
            Return ThisMessage._id
        End Get
    End Property

    Public ReadOnly Property MessageStoreId As String
        Get
            Return ThisMessage.MessageStoreId
        End Get
    End Property

    Public ReadOnly Property MimeText As String
        Get
            Return ThisMessage.Mime
        End Get
    End Property

    Public ReadOnly Property ContentType As String
        Get
            Return ThisMessage.ContentType
        End Get
    End Property

    Public ReadOnly Property ContentTransferEncoding As String
        Get
            Return ThisMessage.ContentTransferEncoding
        End Get
    End Property

    Public ReadOnly Property CharSet As String
        Get
            Return ThisMessage.CharSet
        End Get
    End Property

    Public ReadOnly Property Language As String
        Get
            Return ThisMessage.Language
        End Get
    End Property

    Public ReadOnly Property BodyPlainText As String
        Get
            Return ThisMessage.BodyPlainText
        End Get
    End Property

    Public ReadOnly Property BodyPlainTextLastReply As String
        Get
            Return ThisMessage.BodyPlainTextLastReply
        End Get
    End Property

    Public ReadOnly Property BodyHTML As String
        Get
            Return ThisMessage.BodyHTML
        End Get
    End Property


    Public ReadOnly Property Dated As Date
        Get
            Return ThisMessage.Dated
        End Get
    End Property

    Public ReadOnly Property OrigDate As Date
        Get
            Return ThisMessage.OrigDate
        End Get
    End Property

    Public ReadOnly Property From As String
        Get
            ' Returns the Data text of the address object. Like the other plain getters, this has
            ' no Try, so an exception propagates to the calling script.
            Return ThisMessage.From.Data
        End Get
    End Property

    Public ReadOnly Property Sender As String
        Get
            Return ThisMessage.Sender.Data
        End Get
    End Property

    Public ReadOnly Property ReplyTo As String
        Get
            Return ThisMessage.ReplyTo.Data
        End Get
    End Property

    Public ReadOnly Property InReplyTo As String
        Get
            Return ThisMessage.InReplyTo.Data
        End Get
    End Property

    Public ReadOnly Property References As String
        Get
            Return ThisMessage.References
        End Get
    End Property

    Public ReadOnly Property ReturnPath As String
        Get
            Return ThisMessage.ReturnPath
        End Get
    End Property

    Public ReadOnly Property ToAddress As String
        Get
            Return ThisMessage.ToAddress.Data
        End Get
    End Property

    Public ReadOnly Property CC As String
        Get
            Return ThisMessage.CC.Data
        End Get
    End Property

    Public ReadOnly Property BCC As String
        Get
            Return ThisMessage.BCC.Data
        End Get
    End Property


    Public ReadOnly Property Subject As String
        Get
            Return ThisMessage.Subject
        End Get
    End Property

    Public ReadOnly Property Size As Integer
        Get
            Return ThisMessage.Size
        End Get
    End Property

    Public ReadOnly Property Importance As String
        Get
            Return ThisMessage.Importance
        End Get
    End Property

    Public ReadOnly Property Sensitivity As String
        Get
            Return ThisMessage.Sensitivity
        End Get
    End Property

    Public ReadOnly Property CallbackUrl As String
        Get
            Return ThisMessage.CallbackURL
        End Get
    End Property

    Public ReadOnly Property ValidateUrl As String
        Get
            Return ThisMessage.ValidateURL
        End Get
    End Property

    Public ReadOnly Property ResultsUrl As String
        Get
            Return ThisMessage.ResultsURL
        End Get
    End Property

    ''' <summary>
    ''' Strips the enclose markers and trims, so an enclosed, space-padded name becomes the bare
    ''' name. Lookup order: an extracted field's Value (Nothing becomes ""), then a variable, then
    ''' ReplaceFieldNames on the re-enclosed name, which lets non-variable field names resolve. An
    ''' empty name or any exception returns "".
    ''' </summary>
    Public Function GetValue(Name As String) As String
        Try
            If Not String.IsNullOrEmpty(Name) Then
                Name = Name.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd).Trim
                Dim mVal = ThisMessage.ExtractedFields(Name)
                If mVal IsNot Nothing Then Return If(mVal.Value, "")
                If ThisMessage.HasVariable(Name) Then Return ThisMessage.VariableValue(Name)
                Return ThisMessage.ReplaceFieldNames(ReplaceEncloseStart & Name & ReplaceEncloseEnd, False)
            End If

            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup order as GetValue, with each result converted through IntFromString. An
    ''' empty name or any exception yields 0.
    ''' </summary>
    Public Function GetValueInteger(Name As String) As Integer
        Try
            If Not String.IsNullOrEmpty(Name) Then
                Name = Name.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd).Trim
                Dim mVal = ThisMessage.ExtractedFields(Name)
                If mVal IsNot Nothing Then Return If(mVal.Value, "").IntFromString
                If ThisMessage.HasVariable(Name) Then Return ThisMessage.VariableValue(Name).IntFromString

                Return ThisMessage.ReplaceFieldNames(ReplaceEncloseStart & Name & ReplaceEncloseEnd, False).IntFromString
            End If

            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup order, converted through DateFromString. Returning Nothing for a Date
    ''' gives its default value, 01/01/0001 00:00, not a null.
    ''' </summary>
    Public Function GetValueDate(Name As String) As Date
        Try
            If Not String.IsNullOrEmpty(Name) Then
                Name = Name.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd).Trim
                Dim mVal = ThisMessage.ExtractedFields(Name)
                If mVal IsNot Nothing Then Return If(mVal.Value, "").DateFromString
                If ThisMessage.HasVariable(Name) Then Return ThisMessage.VariableValue(Name).DateFromString

                Return ThisMessage.ReplaceFieldNames(ReplaceEncloseStart & Name & ReplaceEncloseEnd, False).DateFromString
            End If

            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup order, converted through BoolFromString. An empty name or any exception
    ''' yields False.
    ''' </summary>
    Public Function GetValueBoolean(Name As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(Name) Then
                Name = Name.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd).Trim
                Dim mVal = ThisMessage.ExtractedFields(Name)
                If mVal IsNot Nothing Then Return If(mVal.Value, "").BoolFromString
                If ThisMessage.HasVariable(Name) Then Return ThisMessage.VariableValue(Name).BoolFromString

                Return ThisMessage.ReplaceFieldNames(ReplaceEncloseStart & Name & ReplaceEncloseEnd, False).BoolFromString
            End If

            Return False
        Catch
            Return False
        End Try
    End Function

    Public Sub SetValue(Name As String, Value As String)
        Try
            ' Exceptions from AssignTo are swallowed, so a failed assignment is silent to the
            ' script.
            ThisMessage.AssignTo(Name, Value)
        Catch

        End Try
    End Sub

    Public Sub SetValueInteger(Name As String, Value As Integer)
        Try
            ' Integer values are stored as their string form and read back by GetValueInteger
            ' through IntFromString.
            ThisMessage.AssignTo(Name, Value.ToString)
        Catch

        End Try
    End Sub

    Public Sub SetValueDate(Name As String, Value As Date)
        Try
            ' Dates are stored as text in the format produced by DateAndTimeStringSQLFormat, not
            ' as Date objects.
            ThisMessage.AssignTo(Name, Value.DateAndTimeStringSQLFormat)
        Catch

        End Try
    End Sub

    Public Sub SetValueBoolean(Name As String, Value As Boolean)
        Try
            ' Boolean.ToString stores "True" or "False".
            ThisMessage.AssignTo(Name, Value.ToString)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' This default property lets scripts write msg("Name") and msg("Name") = value. Get goes
    ''' through GetValue's full lookup and error handling, but Set calls AssignTo outside any Try,
    ''' so unlike SetValue its exceptions reach the caller.
    ''' </summary>
    Default Public Property VariableValue(Name As String) As String
        Get
            Return GetValue(Name)
        End Get
        Set(value As String)
            ThisMessage.AssignTo(Name, value)
        End Set
    End Property
End Class

''' <summary>
''' A fixed snapshot of one attachment or related item. Its four values are set once in the
''' constructor and exposed read-only.
''' </summary>
Public Class currentMessageAttachment
    Sub New(sName As String, sContentType As String, sLocation As String, iSize As Integer)
        _Name = sName
        _ContentType = sContentType
        _Location = sLocation
        _Size = iSize
    End Sub

    Public ReadOnly Property Name As String

    Public ReadOnly Property ContentType As String

    Public ReadOnly Property Location As String

    Public ReadOnly Property Size As Integer
End Class

''' <summary>
''' A fixed name/value pair copied from one message header at construction.
''' </summary>
Public Class currentMessageHeader
    Sub New(sName As String, sValue As String)
        _Name = sName
        _Value = sValue
    End Sub

    Public ReadOnly Property Name As String

    Public ReadOnly Property Value As String
End Class
End Namespace
