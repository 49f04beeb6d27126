' One log line from a message's automation run, holding its time, error flag, line number, text
' and node name, with read-only views for display. _id and the views are left out of JSON, so
' ToString emits only the stored fields on a single line.
Imports Newtonsoft.Json

Public Class clsMessageLogLine

    <JsonIgnore>
    Public Property _id As String

    Public Property MessageStoreId As String
    Public Property AutomationId As String
    Public Property LineNumber As Integer
    Public Property Dated As Date
    Public Property IsError As Boolean
    Public Property LineText As String
    Public Property NodeName As String

    <JsonIgnore>
    Public ReadOnly Property LineWithDate As String
        Get
            Return $"{Dated.DateStringSQLFormat}:{Dated.TimeStringSQLFormat} " &
                $"{IIf(IsError, "*", "")}{LineText}" &
                $"{IIf(LineNumber > 0, $" Line: {LineNumber}", "")}"
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property TruncatedLine As String
        Get
            ' Text over 500 characters goes through Truncate(497) and gets "..." appended.
            If LineText.Length > 500 Then
                Return $"{LineText.Truncate(497)}..."
            Else
                Return LineText
            End If
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IsSubCall As Boolean
        Get
            Try
                ' Requires LineNumber 0 and " [Called] " both in the full text and in what TrimTo
                ' returns for ", Subject: ".
                If LineNumber = 0 AndAlso LineText.Contains(" [Called] ") AndAlso LineText.TrimTo(", Subject: ").Contains(" [Called] ") Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Sub New()
        MessageStoreId = ""
        AutomationId = ""
        LineText = ""
        NodeName = ""
        ' Defaults the timestamp to the local time of creation.
        Dated = Now
    End Sub

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.None)
    End Function
End Class
