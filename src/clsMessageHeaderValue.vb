' Pairs a header name with its value and renders them as one "Name: value" line, both sides
' trimmed, ending in CRLF.
Imports Newtonsoft.Json

Public Class clsMessageHeaderValue
    Public Property Header As String
    Public Property Value As String

    Public Sub New()
        Header = ""
        Value = ""
    End Sub

    <JsonIgnore>
    Public ReadOnly Property HeaderLine As String
        Get
            Return $"{Header.Trim}: {Value.Trim}{vbCrLf}"
        End Get
    End Property

End Class
