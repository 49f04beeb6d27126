' Holds a server's licence and registration record plus usage statistics, and reports them to a
' remote endpoint. clsServerUsageInstance stores the serial, registration and API-limit fields,
' and its JsonIgnore properties compute product, edition, evaluation expiry and an offline
' registration link from them. GetInstance and SendViaHTTPGet build one query string and reuse it:
' they try clsHttpRequest first, then send the same query to a fixed address with HttpClient. Send
' posts the record's JSON inside email MIME and falls back to SendViaHTTPGet. clsServerUsageStats
' nests an instance and posts its own JSON the same way, with no fallback. Every network method
' catches exceptions and returns an empty string or False.
Imports Newtonsoft.Json

Public Class clsServerUsageInstance

    Public Property _id As String
    Public Property Build As String
    Public Property SerialNumber As String
    Public Property UnlockCode As String
    Public Property Level As Integer
    Public Property RegisteredUser As String
    Public Property RegisteredName As String
    Public Property RegisteredEmail As String
    Public Property RegisteredDate As Date
    Public Property Evaluation As Boolean
    Public Property EvaluationExpires As Date
    ''' <summary>
    ''' These defaults apply to a newly constructed instance; during deserialization, a value
    ''' present in the JSON replaces them.
    ''' </summary>
    Public Property ApiActive As Boolean = True
    Public Property ApiLimitDay As Integer = 200
    Public Property CloudMetaStore As Boolean
    Public Property SerialCancelled As Boolean
    Public Property SerialRegistrations As Integer
    Public Property LastUpdated As Date

    ''' <summary>
    ''' JsonIgnore keeps these derived values out of the JSON from ToString, so only the stored
    ''' fields are posted.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Product As String
        Get
            ' The first character of the serial decides the product: a serial starting with "7"
            ' selects the first name, while a null, empty or any other serial selects the second.
            If Not String.IsNullOrEmpty(SerialNumber) AndAlso SerialNumber.StartsWith("7") Then
                Return "WhosOn"
            End If
            Return "ThinkAutomation"
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property Edition As String
        Get
            ' Only levels 1, 3 and 4 have their own edition names; every other value, including 0
            ' and 2, returns "Pro".
            Select Case Level
                Case 1
                    Return "Standard"
                Case 3
                    Return "Dev"
                Case 4
                    Return "Starter"
                Case Else
                    Return "Pro"
            End Select
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property EvaluationExpired As Boolean
        Get
            If Evaluation Then
                ' If no expiry is stored, reading this property writes RegisteredDate plus 30 days
                ' into EvaluationExpires, so later serialization includes it. Registered on day 0
                ' gives an expiry on day 30.
                If EvaluationExpires = Nothing Then EvaluationExpires = RegisteredDate.AddDays(30)
                ' The expiry is compared with the current UTC time, so stored dates are treated as
                ' UTC. An expiry exactly equal to now is not yet expired, and a non-evaluation
                ' record is never expired.
                If EvaluationExpires < Now.ToUniversalTime Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    Public Function GetInstance() As String
        Try
            ' With no serial, nothing is sent and the caller gets an empty string.
            If String.IsNullOrEmpty(SerialNumber) Then
                Return ""
            End If

            Dim oRequest As New clsHttpRequest(Nothing, Nothing)
            Dim sURL As String = "https://api.vendor.example/product/getinstance"


            ' The id goes in as From and the serial as Subject, and results=text requests a
            ' plain-text reply.
            oRequest.AddQueryStringParameter("From", _id, False)
            oRequest.AddQueryStringParameter("Subject", SerialNumber, False)

            oRequest.AddQueryStringParameter("results", "text", False)

            ' The query string is captured before sending so the fallback call can append the
            ' identical parameters.
            Dim sqry As String = oRequest.QueryString

            Dim oResponse As clsChilkatHttpResponse = oRequest.SendRequest("GET", sURL)
            ' Only a non-null response that reports success returns its body; anything else drops
            ' through to the fallback.
            If oResponse IsNot Nothing AndAlso oResponse.Success Then
                Return oResponse.Response
            End If
            ' The fallback blocks on GetStringAsync. A failure status or network error throws and
            ' ends in the Catch, which returns an empty string.
            Using client = New System.Net.Http.HttpClient()
                sURL = "https://203.0.113.10/product/getinstance"
                Dim sCall = $"{sURL}{sqry}"
                Dim sResult As String = client.GetStringAsync(sCall).GetAwaiter.GetResult
                If Not String.IsNullOrEmpty(sResult) Then
                    Return sResult
                End If
            End Using
            Return ""
        Catch
            Return ""
        End Try
    End Function

    Public Function Send() As Boolean
        Try
            ' The timestamp is set before serializing so the body carries the send time. It stays
            ' changed even if sending fails.
            LastUpdated = Now.ToUniversalTime

            Dim oEmail As New Chilkat.Email
            oEmail.AddTo("Instance", "instance@vendor.example")
            oEmail.FromAddress = RegisteredEmail
            oEmail.FromName = RegisteredName
            oEmail.Subject = $"Instance From {RegisteredUser}"
            oEmail.Body = Me.ToString
            ' Removes the CKX-Bounce-Address header field so it is not part of the posted MIME.
            oEmail.RemoveHeaderField("CKX-Bounce-Address")

            Dim oRequest As New clsHttpRest With {
                .Verb = "POST",
                .PostBody = oEmail.GetMime,
                .URL = "https://api.vendor.example/product/receiveinstance"
            }
            Dim sResponse As String = oRequest.SendRequest
            ' The call succeeds only when the POST reports success with a non-empty reply;
            ' otherwise the result comes from the GET fallback.
            If Not oRequest.LastStatusSuccess Or String.IsNullOrEmpty(sResponse) Then
                Return SendViaHTTPGet()
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends every stored field as an "x-" prefixed query parameter, with From and Subject
    ''' mirroring the email. Derived properties are not sent.
    ''' </summary>
    Private Function SendViaHTTPGet() As Boolean
        Try
            Dim sURL As String = "https://api.vendor.example/product/receiveinstance"
            Dim oRequest As New clsHttpRequest(Nothing, Nothing)


            oRequest.AddQueryStringParameter("From", RegisteredEmail, False)
            oRequest.AddQueryStringParameter("Subject", $"Instance From (GET) {RegisteredUser}", False)

            oRequest.AddQueryStringParameter("x-_id", _id, False)
            oRequest.AddQueryStringParameter("x-Build", Build, False)
            oRequest.AddQueryStringParameter("x-SerialNumber", SerialNumber, False)
            oRequest.AddQueryStringParameter("x-UnlockCode", UnlockCode, False)
            oRequest.AddQueryStringParameter("x-Level", Level.ToString, False)
            oRequest.AddQueryStringParameter("x-RegisteredUser", RegisteredUser, False)
            oRequest.AddQueryStringParameter("x-RegisteredName", RegisteredName, False)
            oRequest.AddQueryStringParameter("x-RegisteredEmail", RegisteredEmail, False)
            ' Dates use DateAndTimeStringJsonFormat, and Booleans are sent as "True" or "False".
            oRequest.AddQueryStringParameter("x-RegisteredDate", RegisteredDate.DateAndTimeStringJsonFormat, False)
            oRequest.AddQueryStringParameter("x-Evaluation", Evaluation.ToString(), False)
            oRequest.AddQueryStringParameter("x-EvaluationExpires", EvaluationExpires.DateAndTimeStringJsonFormat, False)
            oRequest.AddQueryStringParameter("x-ApiActive", ApiActive.ToString(), False)
            oRequest.AddQueryStringParameter("x-ApiLimitDay", ApiLimitDay.ToString(), False)
            oRequest.AddQueryStringParameter("x-CloudMetaStore", CloudMetaStore.ToString(), False)
            oRequest.AddQueryStringParameter("x-SerialCancelled", SerialCancelled.ToString(), False)
            oRequest.AddQueryStringParameter("x-SerialRegistrations", SerialRegistrations.ToString(), False)
            oRequest.AddQueryStringParameter("x-LastUpdated", LastUpdated.DateAndTimeStringJsonFormat, False)

            Dim sQry As String = oRequest.QueryString
            Dim oResponse As clsChilkatHttpResponse = oRequest.SendRequest("GET", sURL)
            Dim bResult As Boolean
            ' A null response leaves bResult False, which triggers the fallback.
            If oResponse IsNot Nothing Then bResult = oResponse.Success
            If Not bResult Then
                sURL = "https://203.0.113.10/product/receiveinstance"
                Using client = New System.Net.Http.HttpClient()
                    Dim sCall = $"{sURL}{sQry}"

                    ' In the fallback, any non-empty reply counts as success, whatever its
                    ' content.
                    If Not String.IsNullOrEmpty(client.GetStringAsync(sCall).GetAwaiter().GetResult) Then
                        bResult = True
                    End If
                End Using
            End If

            Return bResult
        Catch
            Return False
        End Try
    End Function

    <JsonIgnore>
    Public ReadOnly Property OfflineRegistrationURL As String
        Get
            ' Builds the link locally and makes no request. Seven fields are each passed through
            ' URLDataEncode, with the first after "?" and the rest joined with "&".
            Dim oResult As New Text.StringBuilder
            oResult.Append("https://api.vendor.example/product/offlineregister")
            oResult.Append($"?x-RegisteredUser={URLDataEncode(RegisteredUser)}")
            oResult.Append($"&x-RegisteredName={URLDataEncode(RegisteredName)}")
            oResult.Append($"&x-RegisteredEmail={URLDataEncode(RegisteredEmail)}")
            oResult.Append($"&x-SerialNumber={URLDataEncode(SerialNumber)}")
            oResult.Append($"&x-Build={URLDataEncode(Build)}")
            oResult.Append($"&x-UnlockCode={URLDataEncode(UnlockCode)}")
            oResult.Append($"&x-_id={URLDataEncode(_id)}")
            Return oResult.ToString
        End Get
    End Property


    Public Overrides Function ToString() As String
        ' Serializes with the shared JsonSettings; JsonIgnore members are left out.
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsServerUsageStats

    Public Property _id As String
    ''' <summary>
    ''' Instance and both lists start initialized, so a new stats object serializes a nested object
    ''' and empty arrays rather than nulls.
    ''' </summary>
    Public Property Instance As New clsServerUsageInstance
    Public Property LastSent As Date
    Public Property ServerLastStarted As Date
    Public Property MessageStoreType As String
    Public Property MessageStoreSize As String
    Public Property MessageStoreCount As Integer
    Public Property UsersCount As Integer
    Public Property UsersConnected As Integer
    Public Property UsersConnectedPeak As Integer
    Public Property SolutionsCount As Integer
    Public Property MessageSourcesCount As Integer
    Public Property AutomationsCount As Integer
    Public Property MessageSourceTypes As New List(Of String)
    Public Property UsedClasses As New List(Of clsServerUsageStatsClass)

    Public Function Send() As Boolean
        Try
            Dim oEmail As New Chilkat.Email
            oEmail.AddTo("Usage", "usage@vendor.example")
            ' If Instance is Nothing, the sender and subject stay unset, but the body is still
            ' posted.
            If Instance IsNot Nothing Then
                oEmail.FromAddress = Instance.RegisteredEmail
                oEmail.FromName = Instance.RegisteredName
                oEmail.Subject = $"Usage From {Instance.RegisteredUser}"
            End If
            oEmail.Body = Me.ToString
            oEmail.RemoveHeaderField("CKX-Bounce-Address")

            Dim oRequest As New clsHttpRest With {
                .Verb = "POST",
                .PostBody = oEmail.GetMime,
                .URL = "https://api.vendor.example/addmessage?taid=YOUR_APP_ID"}

            ' The response text is discarded; success depends only on LastStatusSuccess, and
            ' unlike the instance Send there is no GET fallback.
            oRequest.SendRequest()

            Return oRequest.LastStatusSuccess
        Catch
            Return False
        End Try
    End Function

    Public Overrides Function ToString() As String
        ' Uses default settings with indentation; the JsonIgnore members of the nested Instance
        ' are still excluded because the attribute sits on the type.
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

End Class
