' Holds one web callback record for a stored message, with its event, request parameters and
' response, and ToString serialises it to JSON through JsonSettingsCompressed.
Imports Newtonsoft.Json

Public Class clsMessageWebCallback
    Public Property _id As String

    Public Property MessageStoreId As String = ""
    Public Property SolutionId As String = ""
    Public Property AutomationId As String = ""
    Public Property ActionId As String = ""

    Public Property DateSubmitted As Date
    Public Property DateRequested As Date
    Public Property DateExpires As Date

    Public Property EventName As String = ""

    Public Property EventData As String = ""

    Public Property Status As Integer

    Public Property ContentType As String = ""

    Public Property RequestParameters As List(Of clsKeyValuePair)
    <JsonIgnore>
    Public ReadOnly Property RequestParametersJson As String
        Get
            ' A Nothing list gives an empty string rather than the JSON null.
            If RequestParameters IsNot Nothing Then
                Return JsonConvert.SerializeObject(RequestParameters)
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property Response As String = ""

    Public Sub New()
        Me.MessageStoreId = ""
        Me.SolutionId = ""
        Me.AutomationId = ""
        Me.ActionId = ""

        Me.EventName = ""
        Me.EventData = ""
        Me.ContentType = ""
        Me.Response = ""

        ' Each new callback gets an _id from UniqueKey, submitted and requested times of the
        ' current UTC moment, an expiry ten minutes later and the content type text/html, which
        ' overrides the empty default set above.
        Me._id = UniqueKey
        Me.DateSubmitted = Now.ToUniversalTime
        Me.DateRequested = Now.ToUniversalTime
        Me.DateExpires = Now.ToUniversalTime.AddMinutes(10)
        Me.ContentType = "text/html"
        Me.RequestParameters = New List(Of clsKeyValuePair)
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function

End Class
