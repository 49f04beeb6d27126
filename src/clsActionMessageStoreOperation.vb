' Holds the settings for one message-store action and renders them as a marked-up description and
' as JSON. The settings cover which operation to run, the conversation filters and search
' criteria, the message source, and the names to assign results to. LiteDB stores the properties
' and Newtonsoft.Json serializes them, but ClassGroup and ActionDescription carry ignore
' attributes for both, so neither is persisted. The constructor gives each new instance its own
' _id. ActionDescription reads Operation and then only the fields that operation uses.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionMessageStoreOperation
    ''' <summary>
    ''' The name _id is the field LiteDB uses as the document key, so this value identifies the
    ''' stored action.
    ''' </summary>
    Public Property _id As String
    Public Property ClassName As String = "MessageStoreOperation"
    Public Property ClassDesc As String = "Message Store Operation"
    ''' <summary>
    ''' Because of these attributes, ClassGroup is never written to the database or to JSON. Every
    ''' instance therefore reports the initializer value.
    ''' </summary>
    <BsonIgnore>
    <JsonIgnore>
    Public Property ClassGroup As String = "General"
    ''' <summary>
    ''' Holds a MailStoreOperationEnum value as a plain Integer. A value that matches no Case in
    ''' ActionDescription produces only the assign-to text.
    ''' </summary>
    Public Property Operation As Integer
    ''' <summary>
    ''' The defaults are placeholder tokens kept as literal text. ActionDescription shows them
    ''' exactly as stored.
    ''' </summary>
    Public Property ConversationEmail1 As String = "%Msg_From%"
    Public Property ConversationEmail2 As String = "%Msg_To%"
    Public Property ConversationSubject As String = "%Msg_Subject%"
    ''' <summary>
    ''' Both limits are used by the conversation cases and by Search. A limit appears in the
    ''' description only when it is greater than zero.
    ''' </summary>
    Public Property ConversationMax As Integer = 100
    Public Property ConversationAgeDays As Integer = 30
    ''' <summary>
    ''' Each search criterion starts empty. Only criteria that are non-empty add a clause to the
    ''' Search description.
    ''' </summary>
    Public Property SearchText As String = ""
    Public Property SearchSubject As String = ""
    Public Property SearchFromAddress As String = ""
    Public Property SearchToAddress As String = ""
    Public Property SearchTextReturnValue As String = ""
    Public Property SearchFromDate As String = ""
    Public Property SearchToDate As String = ""
    Public Property SearchMessageIdsIn As String = ""
    Public Property SearchDistinct As Boolean
    Public Property SearchIncludeDigest As Boolean

    Public Property IsWebChat As Boolean
    Public Property IncludeLinks As Boolean

    Public Property SearchUseLocalLinks As Boolean
    Public Property ConversationUseLocalLinks As Boolean
    Public Property ReturnAs As Integer
    ''' <summary>
    ''' The Search case checks MessageSourceId to decide whether to add the "In" clause, but it
    ''' prints MessageSourceName.
    ''' </summary>
    Public Property MessageSourceId As String = ""
    Public Property MessageSourceName As String = ""
    Public Property AssignTo As String = ""
    Public Property AssignCountTo As String = ""

    Public Sub New()
        ' Each construction draws a new key from TGlobals.UniqueKey, so two new instances never
        ' start with the same _id.
        _id = TGlobals.UniqueKey
    End Sub
    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The text is built by concatenation. Operation titles go through MarkUpUnQuoted,
            ' while user values go through MarkUp with a theme colour.
            Dim sReturn As String = ""
            Select Case Operation
                Case MailStoreOperationEnum.GetCurrentConversation, MailStoreOperationEnum.GetConversation
                    ' Both conversation operations share one Case so they can share the limit
                    ' clauses below it. Only the non-current form shows the addresses and subject.
                    If Operation = MailStoreOperationEnum.GetCurrentConversation Then
                        sReturn &= TGlobals.MarkUpUnQuoted("Get Current Conversation", TGlobals.Theme.SyntaxColor.Param1)
                    Else
                        sReturn &= TGlobals.MarkUpUnQuoted("Get Conversation", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp("Between") & TGlobals.MarkUp(ConversationEmail1, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUp("And") & TGlobals.MarkUp(ConversationEmail2, TGlobals.Theme.SyntaxColor.Param2)
                        sReturn &= TGlobals.MarkUp("Subject") & TGlobals.MarkUp(ConversationSubject, TGlobals.Theme.SyntaxColor.Param2)

                    End If

                    ' With the defaults, this appends "Max Items" 100 and "Max Days" 30. Setting
                    ' either value to 0 drops its clause.
                    If ConversationMax > 0 Then
                        sReturn &= TGlobals.MarkUp("Max Items") & TGlobals.MarkUp(ConversationMax.ToString, TGlobals.Theme.SyntaxColor.Param3)
                    End If
                    If ConversationAgeDays > 0 Then
                        sReturn &= TGlobals.MarkUp("Max Days") & TGlobals.MarkUp(ConversationAgeDays.ToString, TGlobals.Theme.SyntaxColor.Param3)
                    End If
                ' These Cases name the operation and, where relevant, the conversation parties or
                ' the source name. They add no limits.
                Case MailStoreOperationEnum.DropMessage
                    sReturn &= TGlobals.MarkUpUnQuoted("Drop Message", TGlobals.Theme.SyntaxColor.Param1)
                Case MailStoreOperationEnum.DropCurrentConversation
                    sReturn &= TGlobals.MarkUpUnQuoted("Drop Current Conversation", TGlobals.Theme.SyntaxColor.Param1)

                Case MailStoreOperationEnum.DropConversation
                    sReturn &= TGlobals.MarkUpUnQuoted("Drop Conversation", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp("Between") & TGlobals.MarkUp(ConversationEmail1, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUp("And") & TGlobals.MarkUp(ConversationEmail2, TGlobals.Theme.SyntaxColor.Param2)
                    sReturn &= TGlobals.MarkUp("Subject") & TGlobals.MarkUp(ConversationSubject, TGlobals.Theme.SyntaxColor.Param2)
                Case MailStoreOperationEnum.PauseMessageSource
                    sReturn &= TGlobals.MarkUpUnQuoted("Pause Message Source", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(MessageSourceName, TGlobals.Theme.SyntaxColor.Param2)
                Case MailStoreOperationEnum.ResumeMessageSource
                    sReturn &= TGlobals.MarkUpUnQuoted("Resume Message Source", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(MessageSourceName, TGlobals.Theme.SyntaxColor.Param2)
                Case MailStoreOperationEnum.GetMessageSourceStatus
                    sReturn &= TGlobals.MarkUpUnQuoted("Get Message Source Status", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(MessageSourceName, TGlobals.Theme.SyntaxColor.Param2)
                Case MailStoreOperationEnum.Search
                    ' Clauses are collected here first so that "AND" is inserted only between
                    ' clauses. For example, SearchText "x" with SearchToAddress "y" gives Search
                    ' For x AND To Address Containing y. SearchSubject on its own gives no leading
                    ' AND.
                    Dim sSearchString As String = ""
                    If Not String.IsNullOrEmpty(SearchText) Then
                        sSearchString &= TGlobals.MarkUpUnQuoted("Search For", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(SearchText, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    If Not String.IsNullOrEmpty(SearchSubject) Then
                        If Not String.IsNullOrEmpty(sSearchString) Then
                            sSearchString &= TGlobals.MarkUp("AND")
                        End If
                        sSearchString &= TGlobals.MarkUpUnQuoted("From Subject Containing", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(SearchSubject, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    If Not String.IsNullOrEmpty(SearchFromAddress) Then
                        If Not String.IsNullOrEmpty(sSearchString) Then
                            sSearchString &= TGlobals.MarkUp("AND")
                        End If
                        sSearchString &= TGlobals.MarkUpUnQuoted("From Address Containing", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(SearchFromAddress, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    If Not String.IsNullOrEmpty(SearchToAddress) Then
                        If Not String.IsNullOrEmpty(sSearchString) Then
                            sSearchString &= TGlobals.MarkUp("AND")
                        End If
                        sSearchString &= TGlobals.MarkUpUnQuoted("To Address Containing", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(SearchToAddress, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    If Not String.IsNullOrEmpty(SearchTextReturnValue) Then
                        If Not String.IsNullOrEmpty(sSearchString) Then
                            sSearchString &= TGlobals.MarkUp("AND")
                        End If
                        sSearchString &= TGlobals.MarkUpUnQuoted("Return Values Containing", TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(SearchTextReturnValue, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    ' The search clauses come before the source, id, limit and distinct
                    ' qualifiers, so those qualifiers always follow the criteria.
                    sReturn &= sSearchString
                    If Me.MessageSourceId.Length > 0 Then
                        sReturn &= TGlobals.MarkUp("In") & TGlobals.MarkUp(Me.MessageSourceName, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    ' SearchMessageIdsIn is shown exactly as stored, without being parsed or
                    ' split.
                    If Not String.IsNullOrEmpty(SearchMessageIdsIn) Then
                        sReturn &= TGlobals.MarkUp("Ids In") & TGlobals.MarkUp(SearchMessageIdsIn, TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    If ConversationMax > 0 Then
                        sReturn &= TGlobals.MarkUp("Max Items") & TGlobals.MarkUp(ConversationMax.ToString, TGlobals.Theme.SyntaxColor.Param3)
                    End If
                    If ConversationAgeDays > 0 Then
                        sReturn &= TGlobals.MarkUp("Max Days") & TGlobals.MarkUp(ConversationAgeDays.ToString, TGlobals.Theme.SyntaxColor.Param3)
                    End If
                    ' "(Distinct)" is appended last among the Search qualifiers and only when the
                    ' flag is set.
                    If SearchDistinct Then
                        sReturn &= TGlobals.MarkUp("(Distinct)", TGlobals.Theme.SyntaxColor.Param3)
                    End If
            End Select
            ' These two calls run after the Select for every Operation value, including values
            ' that match no Case. The count target comes before the value target.
            sReturn &= TGlobals.MarkUpAssignTo(Me.AssignCountTo, "Assign Count To")
            sReturn &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
            Return sReturn
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Returns the full JSON of the object, not ActionDescription, which is excluded by
        ' JsonIgnore.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
    Public Function ToStringAsciiEncoded() As String
        ' Uses the same serializer with a different settings object from TGlobals. Apart from
        ' that, the output differs from ToString only as those settings make it differ.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompresssedEncoded)
    End Function

End Class
