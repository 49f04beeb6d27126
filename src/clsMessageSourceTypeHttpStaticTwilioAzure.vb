' Holds the settings for four message source kinds: HTTP, static scheduled, Twilio and Azure
' queue. The static settings can render themselves as a MIME email built with Chilkat. The Twilio
' settings can fill an automation with a comment action followed by one JSON extract-field action
' per key of an incoming SMS payload. The HTTP and Azure classes only hold values with defaults.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsMessageSourceTypeHttp

    Public Property Url As String = ""
    Public Property CustomHeaders As String = ""
    Public Property Follow As Boolean = True
    ''' <summary>
    ''' Created with the instance, so Auth is not Nothing on a new object.
    ''' </summary>
    Public Property Auth As New clsAuthType
    Public Property Clean As Integer
    Public Property Fail As Integer

End Class

Public Class clsMessageSourceTypeStatic

    Public Property AutoRunSubject As String = ""
    Public Property AutoRunBody As String = ""
    Public Property AutoRunFrom As String = ""
    Public Property AutoRunTo As String = ""
    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property Mime As String
        Get
            Try
                Dim _NewEmail = New Chilkat.Email
                ' AutoRunTo is handed to clsMessageRecipient as FullAddress, and that object's
                ' Name and Email are what reach AddTo.
                Dim _ThisRecipient As New clsMessageRecipient With {.FullAddress = AutoRunTo}
                With _NewEmail
                    .FromAddress = AutoRunFrom
                    .Body = AutoRunBody
                    .Subject = AutoRunSubject
                    .AddTo(_ThisRecipient.Name, _ThisRecipient.Email)
                    ' Strips the Message-ID and CKX-Bounce-Address headers so they do not appear
                    ' in the returned MIME.
                    .RemoveHeaderField("Message-ID")
                    .RemoveHeaderField("CKX-Bounce-Address")
                    Return .GetMime
                End With
            Catch ex As Exception
                ' Any failure yields an empty string rather than an exception.
                Return ""
            End Try
        End Get
    End Property
End Class

Public Class clsMessageSourceTypeTwilio
    Public Property DefaultResponse As String = ""
    Public Property SID As String = ""
    Public Property Token As String = ""

    ''' <summary>
    ''' Example payload whose keys match, one for one, the fields CreateTwilioExtractedFields
    ''' extracts. It is attached as helper text to the first extract action only.
    ''' </summary>
    Private ReadOnly Property SampleJson As String
        Get
            Return "{ " & vbLf &
                "  ""from"": ""+447700900001""," & vbLf &
                "  ""fromCountry"": ""GB""," & vbLf &
                "  ""fromCity"": """"," & vbLf &
                "  ""fromState"": """"," & vbLf &
                "  ""fromZip"": """"," & vbLf &
                "  ""to"": ""+447700900002""," & vbLf &
                "  ""toCountry"": ""GB""," & vbLf &
                "  ""toCity"": """"," & vbLf &
                "  ""toState"": """"," & vbLf &
                "  ""toZip"": """"," & vbLf &
                "  ""smsStatus"": ""received""," & vbLf &
                "  ""body"": ""Test SMS Message Received""," & vbLf &
                "  ""numMedia"": ""0""," & vbLf &
                "  ""numSegments"": ""1""," & vbLf &
                "  ""messageSid"": ""SMe0000000000000000000000000000000""," & vbLf &
                "  ""accountSid"": ""AC00000000000000000000000000000000""," & vbLf &
                "  ""apiVersion"": ""2010-04-01""" & vbLf &
                "}"
        End Get
    End Property
    Public Sub CreateTwilioExtractedFields(ThisAutomation As clsAutomation)
        ' The comment action is created first, so it heads the block of extract actions added
        ' below.
        CType(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = "Extract Twilio SMS Data"

        ' Only the "from" action carries the sample JSON as its HelperMessage, so the example
        ' appears once at the top.
        TwilioExtractedField(ThisAutomation, "from").HelperMessage = SampleJson
        ' Each call appends one action, so the actions follow the key order of SampleJson.
        TwilioExtractedField(ThisAutomation, "fromCountry")
        TwilioExtractedField(ThisAutomation, "fromCity")
        TwilioExtractedField(ThisAutomation, "fromState")
        TwilioExtractedField(ThisAutomation, "fromZip")
        TwilioExtractedField(ThisAutomation, "to")
        TwilioExtractedField(ThisAutomation, "toCountry")
        TwilioExtractedField(ThisAutomation, "toCity")
        TwilioExtractedField(ThisAutomation, "toState")
        TwilioExtractedField(ThisAutomation, "toZip")
        TwilioExtractedField(ThisAutomation, "smsStatus")
        TwilioExtractedField(ThisAutomation, "body")
        TwilioExtractedField(ThisAutomation, "numMedia")
        TwilioExtractedField(ThisAutomation, "numSegments")
        TwilioExtractedField(ThisAutomation, "messageSid")
        TwilioExtractedField(ThisAutomation, "accountSid")
        TwilioExtractedField(ThisAutomation, "apiVersion")
    End Sub
    ''' <summary>
    ''' Sets the name, JSON path and inserted field name all to the key, so "smsStatus" is read from
    ''' the smsStatus property into a field called smsStatus. If Create returns another type,
    ''' TryCast gives Nothing, and the first assignment throws and is caught, returning Nothing.
    ''' </summary>
    Private Function TwilioExtractedField(ThisAutomation As clsAutomation, ByVal ExtractFrom As String) As clsActionExtractField
        Try
            Dim _ExtractField = TryCast(ThisAutomation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
            _ExtractField.Name = ExtractFrom
            _ExtractField.ExtractJson = True
            _ExtractField.ExtractJsonPath = ExtractFrom
            _ExtractField.InsertFieldName = ExtractFrom
            Return _ExtractField
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

Public Class clsMessageSourceTypeAzure
    Public Property QueueAccount As String = ""
    Public Property QueueAccessKey As String = ""
    Public Property QueueName As String = ""
    Public Property QueueSSL As Boolean
    Public Property VisibilityTimeout As Integer = 60
    Public Property DeleteMessages As Boolean = True
End Class
