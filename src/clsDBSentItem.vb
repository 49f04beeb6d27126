''' <summary>
''' Contains items that were sent
''' </summary>
Public Class clsDBSentItem
    ''' <summary>
    ''' Backing field starts as an empty string, so AutomationName reads as "" rather than Nothing
    ''' until it is set.
    ''' </summary>
    Private strAutomationName As String = ""

    Public Property _id As String
    Public Property SolutionId As String
    Public Property AutomationId As String
    Public Property MessageStoreId As String
    Public Property DateSent As Date
    Public Property SentTo As String
    Public Property SentFrom As String
    ''' <summary>
    ''' Stores type of send
    ''' </summary>
    Public Property SentType As Integer
    Public Property Subject As String
    Public Property Scheduled As Boolean
    Public Property Importance As Integer
    Public Property Attachments As Boolean
    Public Property Success As Boolean
    Public Property Result As String
    ''' <summary>
    ''' Stores size of email in bytes
    ''' </summary>
    Public Property MessageSize As Integer
    Public Property Message As clsAutomationOutgoingMessage

    ''' <summary>
    ''' AutomationName, AttachmentNames and SizeString are left out of the JSON, so AutomationName
    ''' must be filled again after loading while the other two are derived on each read.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property AutomationName As String
        Get
            Return strAutomationName
        End Get
        Set(value As String)
            strAutomationName = value
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property AttachmentNames As String
        Get
            Try

                ' Falls back to an empty string both when there is no Message and when reading its
                ' attachment names throws.
                If Message IsNot Nothing Then Return Message.AttachmentNames
                Return ""
            Catch
                Return ""
            End Try

        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property SizeString As String
        Get
            ' Derived from the byte count in MessageSize each time it is read.
            Return FormatFileSize(MessageSize)
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Serialises every property not marked JsonIgnore, using the shared compressed settings.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
