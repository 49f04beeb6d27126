' A plain data holder for one attachment of a stored message, with its metadata and its content
' held as a string.
Imports Newtonsoft.Json

Public Class clsDBMessageStoreMessageAttachment

#Region "Public Properties"
    Public Property MessageId() As String
    Public Property FileName() As String
    Public Property ContentType() As String
    Public Property ContentId() As String
    Public Property Size() As Integer
    Public Property Data() As String

#End Region

End Class
