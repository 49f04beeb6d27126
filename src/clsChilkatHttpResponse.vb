''' <summary>
''' The outcome of clsHttpRequest.SendRequest: status, headers, content type and the body as text
''' (Response) or, for other content types, as binary data (ResponseBinData).
''' </summary>
Public Class clsChilkatHttpResponse
    Public Property Status As Integer
    Public Property StatusText As String = ""
    Public Property ContentType As String = ""
    Public Property LastHeaders As String = ""
    Public Property Response As String = ""
    ''' <summary>
    ''' True when the body was taken as binary data into ResponseBinData.
    ''' </summary>
    Public Property ResponseBinary As Boolean
    Public Property ResponseBinData As Chilkat.BinData
    ''' <summary>
    ''' Set when no response came (connection or runtime error).
    ''' </summary>
    Public Property RuntimeErrorText As String = ""

    ''' <summary>
    ''' A response came with a 2xx status.
    ''' </summary>
    Public ReadOnly Property Success As Boolean
        Get
            Return String.IsNullOrEmpty(RuntimeErrorText) AndAlso Status >= 200 AndAlso Status <= 299
        End Get
    End Property

    ''' <summary>
    ''' The runtime error, else the status and its text for a failed status, else "".
    ''' </summary>
    Public ReadOnly Property ErrorText As String
        Get
            If Not String.IsNullOrEmpty(RuntimeErrorText) Then Return RuntimeErrorText
            If Success Then Return ""
            Return $"{Status} {StatusText}".Trim
        End Get
    End Property
End Class
