' Holds one log line for a message source, stamped with the local time at construction. ToString
' serialises it to unindented JSON without _id, and LineWithDate gives the date and time, an
' asterisk when IsError is set, then the text.
Imports Newtonsoft.Json

Public Class clsMessageSourceLogLine
    <JsonIgnore>
    Public Property _id As String
    Public Property MessageSourceId As String = ""
    Public Property Dated As Date
    Public Property IsError As Boolean
    Public Property LineText As String = ""
    Public Property NodeName As String = ""

    <JsonIgnore>
    Public ReadOnly Property LineWithDate As String
        Get
            Return $"{Dated.DateStringSQLFormat}:{Dated.TimeStringSQLFormat} {IIf(IsError, "*", "")}{LineText}"
        End Get
    End Property

    Public Sub New()
        Me.MessageSourceId = ""
        Me.LineText = ""
        Me.NodeName = ""
        Me.Dated = Now
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, Formatting.None)
    End Function

End Class
