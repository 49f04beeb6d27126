''' <summary>
''' Collects the outcome of creating one outgoing message: the message, success and scheduled flags,
''' and a log that AddLog appends lines to in order.
''' </summary>
Public Class clsAutomationOutgoingMessageCreate


    Public Property ThisSend As New clsAutomationOutgoingMessage
    Public Property Success As Boolean
    Public Property Log As New List(Of clsMessageLogLine)
    Public Property Scheduled As Boolean


    Public Sub AddLog(Message As String, Optional IsError As Boolean = False)
        Dim ThisMsgLog As New clsMessageLogLine
        ThisMsgLog.LineText = Message
        ThisMsgLog.IsError = IsError
        Log.Add(ThisMsgLog)
    End Sub

End Class
