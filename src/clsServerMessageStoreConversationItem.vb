' Holds one message as shown in a conversation view: sender, recipient, body, date, size,
' automation outcome and attachment details. FromName, ToName and ToEmail parse SentFrom or SentTo
' through clsMessageRecipient and are left out of JSON.
Imports Newtonsoft.Json

Public Class clsServerMessageStoreConversationItem ' Used by Conversation view
    Public Property _id As String
    Public Property Body As String
    Public Property SentFrom As String
    Public Property SentTo As String
    Public Property Importance As String
    Public Property MessageDate As Date

    Public Property MessageSize As Integer

    Public Property AutomationId As String
    Public Property AutomationSuccess As Boolean
    Public Property AutomationReturnValue As String

    Public Property Attachments As Boolean
    Public Property AttachmentNames As String

    Public Property ViewUrl As String

    <JsonIgnore>
    Public ReadOnly Property FromName As String
        Get
            Try
                Dim NewFrom As New clsMessageRecipient
                NewFrom.FullAddress = Me.SentFrom
                ' The parsed display name is preferred. When it is empty, the email part is shown
                ' instead, and if parsing throws, the raw SentFrom is returned.
                If NewFrom.Name.Length > 0 Then
                    Return NewFrom.Name
                Else
                    Return NewFrom.Email
                End If
            Catch
                Return Me.SentFrom
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ToName As String
        Get
            Try
                Dim NewTo As New clsMessageRecipient
                NewTo.FullAddress = Me.SentTo
                ' Same rule as FromName, applied to SentTo.
                If NewTo.Name.Length > 0 Then
                    Return NewTo.Name
                Else
                    Return NewTo.Email
                End If
            Catch
                Return Me.SentTo
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ToEmail As String
        Get
            Try
                Dim NewTo As New clsMessageRecipient
                NewTo.FullAddress = Me.SentTo
                ' Returns the parsed email part. The raw SentTo is returned when no email part is
                ' found or parsing throws.
                If NewTo.Email.Length > 0 Then
                    Return NewTo.Email
                Else
                    Return Me.SentTo
                End If
            Catch
                Return Me.SentTo
            End Try
        End Get
    End Property
End Class
