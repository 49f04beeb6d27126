''' <summary>
''' Settings for reading Office 365 mail with an OAuth token: source folder, whether processed mail
''' is moved or deleted, a shared user name, and whether only new mail is read.
''' </summary>
Public Class clsMessageSourceTypeOffice365
    Public Property Token As clsAuthOAuthToken
    Public Property MailFolder As String = ""
    Public Property MailFolderSelectedID As String = ""
    Public Property MailMoveProcessed As Boolean
    Public Property MailMoveToFolder As String = ""
    Public Property DeleteProcessed As String = ""
    Public Property DeleteAll As Boolean
    Public Property ForSharedUserName As String = ""
    Public Property OnlyNew As Boolean = True
End Class
