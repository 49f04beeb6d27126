' Describes one queued outgoing item for an automation, either an email or a call, with
' scheduling, sending-state and retry fields. It wraps a clsAutomationOutgoingMessage. The
' JsonIgnore properties are computed from that message, so ToString writes them out of the JSON.
Imports Newtonsoft.Json

Public Class clsDBOutbox
    Public Property _id As String = ""
    Public Property MessageStoreId As String = ""
    Public Property SolutionId As String = ""
    Public Property AutomationId As String = ""
    Public Property ActionId As String = ""
    ''' <summary>
    ''' DateAdded, ScheduledDate and RetryDate each default to the UTC time at which the object is
    ''' created.
    ''' </summary>
    Public Property DateAdded As Date = Now.ToUniversalTime
    Public Property ScheduledDate As Date = Now.ToUniversalTime
    Public Property Scheduled As Boolean
    Public Property Status As Integer
    Public Property SendTo As String = ""
    Public Property ReplyTo As String = ""
    Public Property SendFrom As String = ""
    Public Property Subject As String = ""
    Public Property Sending As Boolean
    Public Property SendType As Integer
    Public Property RetryDate As Date = Now.ToUniversalTime
    Public Property Retries As Integer

    Public Property Message As clsAutomationOutgoingMessage

    ''' <summary>
    ''' Returns False when there is no Message.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Attachments As Boolean
        Get
            If Message IsNot Nothing Then
                Return Message.HasAttachments
            Else
                Return False
            End If
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property AttachmentNames As String
        Get
            ' Returns an empty string both when Message is Nothing and when reading its
            ' AttachmentNames throws.
            Try
                If Message IsNot Nothing Then
                    Return Message.AttachmentNames
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property SendTypeText As String
        Get
            ' Only SendType 2000 reads as "Call". Every other value, including the default 0,
            ' reads as "Email".
            If SendType = 2000 Then
                Return "Call"
            Else
                Return "Email"
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function

End Class
