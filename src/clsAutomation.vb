' Models one automation: its settings, its ordered action list, and the views and lookups built
' from them. It stores itself in a LiteDB "Automations" collection and also serializes to JSON;
' members marked BsonIgnore or JsonIgnore are left out of the matching form. SetSolution must run
' before most solution-dependent members give useful results, because it links the action list
' back to this object and the solution, and it resets the cached variable lists and temp path.
' Several values are computed lazily into private fields (variable names, variables, SMTP
' addresses, temp path) and are rebuilt after those fields are cleared. Html and PlainText are
' produced by literal string replacement over ActionList.Xaml, so they depend on the exact markup
' text that property emits.
Option Strict Off

Imports LiteDB
Imports Newtonsoft.Json
Imports System.Text
''' <summary>
''' Most members catch every exception and return an empty string, empty list, False or Nothing, so
''' callers see failures only as empty results.
''' </summary>
Public Class clsAutomation
  ''' <summary>
  ''' A new value comes from UniqueKey in the constructor. Message sources' and Call actions'
  ''' AutomationId are compared with it, and it forms part of the temp folder name.
  ''' </summary>
  Public Property _id As String = ""
  Public Property SolutionId As String = ""
  Public Property ClassName As String = "Automation"
  Public Property Enabled As Boolean = True
  Public Property Name As String = "Automation"
  Public Property Details As String = ""
  Public Property CreatedDate As Date
  Public Property CreatedByUsername As String = ""


  Public Property LastEditedRevisionDesc As String = ""
  Public Property LastEditedByUsername As String = ""
  Public Property LastEditedDate As Date

  Public Property AllowConcurrentExecution As Boolean = False
  Public Property SaveOutgoingToSentItems As Boolean = True

  ''' <summary>
  ''' Runtime flags kept only in memory; the LiteDB document does not store them.
  ''' </summary>
  <BsonIgnore> Public Property OutgoingFail As Boolean
  <BsonIgnore> Public Property ToRemove As Boolean

  Public Property ActionList As clsActions

  Public Property SourceValue As String = ""
  Public Property ReturnValue As String = ""

  Public Property RunWithSubject As String = ""
  Public Property RunWithBody As String = ""
  Public Property RunWithFrom As String = ""
  Public Property RunWithTo As String = ""

  Public Property Sample As Boolean

  Public Property GroupName As String = ""


  Public Property ShowInWebView As Boolean = True
  ''' <summary>
  ''' Not persisted to LiteDB; ProcessInfo holds the live counters that the status rows read.
  ''' </summary>
  <BsonIgnore> Public Property LastRevisionId As String = ""
  <BsonIgnore> Public Property ProcessInfo As clsAutomationProcessInfo
  ''' <summary>
  ''' Excluded from both JSON and LiteDB, so it only exists for the lifetime of this instance.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public Property IsNew As Boolean

  ''' <summary>
  ''' Stays Nothing until SetSolution assigns it; members that read ThisSolution.Name or
  ''' MessageSources throw without it and fall into their Catch.
  ''' </summary>
  Dim ThisSolution As clsSolution

  ''' <summary>
  ''' Every new instance gets a fresh _id, a default SourceValue of msg_body wrapped in the replace
  ''' markers, an empty action list and empty process counters.
  ''' </summary>
  Public Sub New()
    _id = UniqueKey
    SourceValue = $"{ReplaceEncloseStart}msg_body{ReplaceEncloseEnd}"
    LastEditedDate = Now
    CreatedByUsername = CurrentUserName
    CreatedDate = Now
    ActionList = New clsActions
    ProcessInfo = New clsAutomationProcessInfo
  End Sub

  ''' <summary>
  ''' Empties the actions and makes TempPath rebuild its folder path on next read; failures are
  ''' reported through SystemError rather than raised.
  ''' </summary>
  Public Sub ClearForReload()
    Try
      strTempPath = ""
      ActionList.Clear()
    Catch ex As Exception
      SystemError("clsAutomation.Clear", "")
    End Try
  End Sub

  ''' <summary>
  ''' Example: Name "Invoices" with 3 actions while disabled gives "Invoices: 3 Actions (Disabled)".
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property Description As String
    Get
      Try
        Return $"{Name}: {ActionsDescription}"
      Catch
        Return Name
      End Try
    End Get
  End Property

  <JsonIgnore> <BsonIgnore> Public ReadOnly Property ActionsDescription As String
    Get
      Try
        Dim strReturn As String = $"{ActionList.Count} Actions"
        If Me.Enabled = False Then strReturn &= " (Disabled)"
        Return strReturn
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Prefers the solution's contact email formatted with the contact name; with no solution or an
  ''' empty contact email it falls back to the local settings sender.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property DefaultFromAddress As String
    Get
      Try
        If Me.Solution IsNot Nothing Then
          If String.IsNullOrEmpty(Me.Solution.ContactEmail) = False Then
            Return Me.Solution.ContactEmail.EmailAddressWithName(Me.Solution.ContactName)
          Else
            Return TGlobals.LocalSettings.EmailFromAddressWithName
          End If
        Else
          Return TGlobals.LocalSettings.EmailFromAddressWithName
        End If
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Builds a new automation, so the copy has its own _id from the constructor. Only the fields
  ''' assigned below are carried over; fields such as SourceValue, RunWith*, GroupName and
  ''' SMTPEmailAddresses keep their constructor defaults. SetSolution runs before ActionList.Copy
  ''' and again after it, so the copied actions are tied to the solution and to the new parent. If
  ''' this automation has no solution, SetSolution throws and the result is Nothing.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property GetCopy As clsAutomation
    Get
      Try
        Dim objRet As New clsAutomation
        objRet.SetSolution(Me.ThisSolution)
        objRet.ActionList.Copy(Me)
        objRet.ActionList.SetSolution(ThisSolution, objRet)
        objRet.CreatedByUsername = CreatedByUsername
        objRet.CreatedDate = CreatedDate
        objRet.LastEditedByUsername = LastEditedByUsername
        objRet.LastEditedDate = LastEditedDate
        objRet.LastEditedRevisionDesc = LastEditedRevisionDesc
        objRet.Name = Name
        objRet.Details = Details
        objRet.Enabled = Enabled
        objRet.AllowConcurrentExecution = AllowConcurrentExecution
        Return objRet
      Catch
        Return Nothing
      End Try
    End Get
  End Property

#Region "Methods"


  ''' <summary>
  ''' ForSolution must not be Nothing, because its _id is read straight away. Clearing the variable
  ''' caches and the temp path makes them rebuild against the new solution on next use.
  ''' </summary>
  Public Sub SetSolution(ForSolution As clsSolution)
    ThisSolution = ForSolution
    Me.SolutionId = ThisSolution._id
    Me.ActionList.SetSolution(ThisSolution, Me)
    Me.ActionList.SetObjects()
    lstVariables = Nothing
    lstVariableNames = Nothing
    strTempPath = ""
  End Sub

  ''' <summary>
  ''' Adds a single Comment action. Option Strict Off lets ActionObject be assigned to the comment
  ''' type without an explicit cast.
  ''' </summary>
  Public Sub CreateDefaultActions(Optional UserName As String = "")
    Dim objAction As clsAction
    Dim objCommentAction As clsActionComment
    objAction = Me.ActionList.Create("Comment", "")
    objCommentAction = objAction.ActionObject
    objAction.CreatedByUsername = UserName
    objCommentAction.Comment = "Automation Actions Follow"
  End Sub

  ''' <summary>
  ''' Opens the database file for this call only and does an upsert. Update returns False when no
  ''' document with the same id exists, and then the record is inserted. It returns True on success
  ''' and False after logging through SystemError.
  ''' </summary>
  Public Function Save(MetaDataFile As String) As Boolean
    Try
      Using db As New LiteDatabase(MetaDataFile)
        Dim col = db.GetCollection(Of clsAutomation)("Automations")
        ' Index on SolutionId so automations can be queried per solution.
        col.EnsureIndex("SolutionId")
        If col.Update(Me) = False Then
          'Does not exist, so insert a new record
          col.Insert(Me)
        Else
          'Updated OK
        End If
        Return True
      End Using
    Catch
      SystemError("clsAutomation.Save", "")
      Return False
    End Try
  End Function

#End Region

#Region "Properties"

  <JsonIgnore> <BsonIgnore> Public ReadOnly Property Solution As clsSolution
    Get
      Return ThisSolution
    End Get
  End Property

  ''' <summary>
  ''' Automations in a library solution count as active whatever either Enabled flag says. Otherwise
  ''' both the solution and the automation must be enabled, and with no solution the result is
  ''' False.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property IsActive As Boolean
    Get
      Try
        If ThisSolution IsNot Nothing Then
          If ThisSolution.IsLibrary Then Return True
          If ThisSolution.Enabled And Enabled = True Then
            Return True
          Else
            Return False
          End If
        Else
          Return False
        End If
      Catch
        Return False
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Passes the value through to the action list keyed by ForExtractFrom. The getter returns "" and
  ''' the setter does nothing when there is no action list.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public Property HelperMessage(Optional ForExtractFrom As String = "") As String
    Get
      Try
        If ActionList IsNot Nothing Then
          Return ActionList.HelperMessage(ForExtractFrom)
        Else
          Return ""
        End If
      Catch
        Return ""
      End Try
    End Get
    Set(value As String)
      If ActionList IsNot Nothing Then

        ActionList.HelperMessage(ForExtractFrom) = value
      End If

    End Set
  End Property

  ''' <summary>
  ''' Caches for the two variable lists below; SetSolution clears them, and
  ''' blnVariableNamesExtracted records which flag built the cached name list.
  ''' </summary>
  Dim lstVariableNames As List(Of String)
  Dim blnVariableNamesExtracted As Boolean
  Dim lstVariables As List(Of clsActionSet)


  ''' <summary>
  ''' The cache holds only one variant. Calling with True and then False rebuilds the list each
  ''' time, while repeated calls with the same flag reuse the same List instance, so callers share
  ''' and can modify it.
  ''' </summary>
  Public ReadOnly Property VariableNamesList(Optional IncludeExtractedFields As Boolean = True) As List(Of String)
    Get
      Try
        If lstVariableNames Is Nothing OrElse blnVariableNamesExtracted <> IncludeExtractedFields Then
          lstVariableNames = ActionList.VariableNamesList(True, IncludeExtractedFields, False, False)
          blnVariableNamesExtracted = IncludeExtractedFields
        End If
        If lstVariableNames IsNot Nothing Then
          Return lstVariableNames
        Else
          Return New List(Of String)
        End If
      Catch
        Return New List(Of String)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Built once from the action list and kept until SetSolution clears it.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property VariablesList As List(Of clsActionSet)
    Get
      Try
        If lstVariables Is Nothing Then lstVariables = ActionList.VariablesList
        If lstVariables IsNot Nothing Then
          Return lstVariables
        Else
          Return New List(Of clsActionSet)
        End If
      Catch
        Return New List(Of clsActionSet)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Emits one HTML table row of nine cells: solution, automation, action count, TotalMessages,
  ''' today, queued, processing, errors, last error. Names and the last error are HTML-encoded, and
  ''' the ?. leaves the cell empty when there is no error.
  ''' </summary>
  Public ReadOnly Property StatusTableRow(TotalMessages As Long) As String
    Get
      Try
        Dim sb As New StringBuilder
        sb.AppendLine("  <tr>")
        sb.AppendLine($"   <td>{ThisSolution.Name.HTMLEncode}{IIf(ThisSolution.Enabled = False, " (Disabled)", "")}</td>")
        sb.AppendLine($"   <td>{Name.HTMLEncode}{IIf(Me.Enabled = False, " (Disabled)", "").ToString}</td>")
        sb.AppendLine($"   <td>{ActionList.Count}</td>")
        sb.AppendLine($"   <td>{ TotalMessages}</td>")
        sb.AppendLine($"   <td>{ProcessInfo.MessagesToday}</td>")
        sb.AppendLine($"   <td>{ProcessInfo.MessagesQueued}</td>")
        sb.AppendLine($"   <td>{ProcessInfo.MessagesProcessing}</td>")
        sb.AppendLine($"   <td>{ProcessInfo.ErrorsCount}</td>")
        sb.AppendLine($"   <td>{ProcessInfo.LastError?.HTMLEncode}</td>")
        sb.AppendLine("  </tr>")
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Builds one Markdown row with seven cells in the same order as the HTML row, without the
  ''' solution and total-message columns.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property StatusTableMarkdown As String
    Get
      Try
        Dim sb As New StringBuilder
        sb.Append($"| {Name}{IIf(Me.Enabled = False, " (Disabled)", "")} ")
        sb.Append($"| {ActionList.Count} ")
        sb.Append($"| {ProcessInfo.MessagesToday} ")
        sb.Append($"| {ProcessInfo.MessagesQueued} ")
        sb.Append($"| {ProcessInfo.MessagesProcessing} ")
        sb.Append($"| {ProcessInfo.ErrorsCount} ")
        sb.Append($"| {ProcessInfo.LastError} ")
        sb.Append("|")
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Joins the names of every message source in the solution whose AutomationId equals this _id, in
  ''' enumeration order. Two matches "Inbox" and "Web" give "Inbox, Web"; with no solution it
  ''' returns "".
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property MessageSourceNames As String
    Get
      Try
        Dim strRet As String = ""
        For Each objSource As KeyValuePair(Of String, clsMessageSource) In ThisSolution.MessageSources.Items
          If objSource.Value.AutomationId = _id Then
            If strRet.Length > 0 Then strRet &= ", "
            strRet &= objSource.Value.Name
          End If
        Next
        Return strRet
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Same matching as MessageSourceNames but joins the source ids with a bare comma.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property MessageSourceIds As String
    Get
      Try
        Dim strRet As String = ""
        For Each objSource As KeyValuePair(Of String, clsMessageSource) In ThisSolution.MessageSources.Items
          If objSource.Value.AutomationId = _id Then
            If strRet.Length > 0 Then strRet &= ","
            strRet &= objSource.Value._id
          End If
        Next
        Return strRet
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns the first matching message source in enumeration order, or Nothing when none matches.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property MessageSourceFirst As clsMessageSource
    Get
      Try
        For Each objSource As KeyValuePair(Of String, clsMessageSource) In ThisSolution.MessageSources.Items
          If objSource.Value.AutomationId = _id Then Return objSource.Value
        Next
        Return Nothing
      Catch
        Return Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Gives the distinct database names used by built-in store actions, chosen by ClassName and
  ''' sorted alphabetically. On an error it returns Nothing rather than an empty list.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property BuiltInDatabaseNames As List(Of String)
    Get
      Try
        Dim lstRet As New List(Of String)
        For Each objAction As clsAction In Me.ActionList.List
          Select Case objAction.ClassName
            Case "BuiltInStore"
              Dim objStore As clsActionBuiltInStore
              objStore = TryCast(objAction.ActionObject, clsActionBuiltInStore)
              If Not lstRet.Contains(objStore.DatabaseName) Then
                lstRet.Add(objStore.DatabaseName)
              End If
            Case "BuiltInStoreFiles"
              Dim objStore As clsActionBuiltInStoreFiles
              objStore = TryCast(objAction.ActionObject, clsActionBuiltInStoreFiles)
              If Not lstRet.Contains(objStore.DatabaseName) Then
                lstRet.Add(objStore.DatabaseName)
              End If
            Case Else
          End Select
        Next
        lstRet.Sort()
        Return lstRet
      Catch
        Return Nothing
      End Try
    End Get
  End Property

#Region "Rendered in Xaml"

  ''' <summary>
  ''' Wraps the action list's XAML in a root StackPanel headed by the bold, encoded name.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property Xaml As String
    Get
      Try
        Dim sb As New StringBuilder
        sb.AppendLine("<StackPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">")
        sb.AppendLine($"<TextBlock Margin=""0,5,0,5"" FontWeight=""Bold"">{Name.HTMLEncode}</TextBlock>")
        sb.Append(Me.ActionList.Xaml)
        sb.AppendLine("</StackPanel>")
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Stacks bordered sections for calling message sources, calling automations and the description,
  ''' then the actions. The first two sections are left out when they would be empty.
  ''' </summary>
  Public ReadOnly Property XamlDetailed(Solutions As clsSolutions) As String
    Get
      Try

        Dim strBorderTop = "<Border Background=""Transparent"" BorderThickness=""1"" BorderBrush=""{DynamicResource ThemeSeparatorLight}"" CornerRadius=""3"" Padding=""4,3,4,3"" Margin=""0,0,0,5"" TextBlock.FontSize=""11"" TextBlock.Foreground=""{DynamicResource ThemeTextLight}"">"
        Dim sb As New StringBuilder
        sb.AppendLine("<StackPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">")
        Dim strItem As String
        strItem = Me.MessageSourceNames
        If strItem.Length > 0 Then
          sb.AppendLine(strBorderTop)
          sb.AppendLine("<StackPanel Orientation=""Horizontal"">")
          sb.AppendLine("<TextBlock>Called By Message Sources:</TextBlock>")
          sb.AppendLine($"<TextBlock FontWeight=""Bold"" Margin=""5,0,0,0"">{strItem.HTMLEncode}</TextBlock>")
          sb.AppendLine("</StackPanel>")
          sb.AppendLine("</Border>")
        End If

        Dim lstSubAutomations As List(Of String)
        lstSubAutomations = Me.CalledByAutomationNames(Solutions)
        If lstSubAutomations.Count > 0 Then
          sb.AppendLine(strBorderTop)
          sb.AppendLine("<StackPanel>")
          sb.AppendLine("<TextBlock>Called By Automations:</TextBlock>")
          ' strItem is reused here as the loop variable; the message-source text it held earlier
          ' has already been written.
          For Each strItem In lstSubAutomations
            sb.AppendLine($"<TextBlock FontWeight=""Bold"">{strItem.HTMLEncode}</TextBlock>")
          Next
          sb.AppendLine("</StackPanel>")
          sb.AppendLine("</Border>")
        End If


        sb.AppendLine(strBorderTop)
        sb.AppendLine($"<TextBlock FontWeight=""Bold"">{ Me.Description.HTMLEncode}</TextBlock>")
        sb.AppendLine("</Border>")


        sb.Append(Me.ActionList.Xaml)
        sb.AppendLine("</StackPanel>")
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property

#End Region

#Region "Called By"

  ''' <summary>
  ''' Scans every action of every automation in every given solution for Call actions whose
  ''' AutomationId is this _id. A caller in the same solution is listed by name only, and one in
  ''' another solution as "Solution: Name". For example, disabled automation "Send" in library
  ''' solution "Lib" becomes "Lib: Send (Disabled) (Library)". Duplicate labels are dropped, so an
  ''' automation with two calls appears once.
  ''' </summary>
  Public ReadOnly Property CalledByAutomationNames(Solutions As clsSolutions) As List(Of String)
    Get
      Try
        Dim lstRet As New List(Of String)
        Dim objAction As clsAction
        Dim objCall As clsActionCallAutomation
        Dim objAutomation As clsAutomation
        Dim objSolution As clsSolution
        Dim strSubAutomation As String
        For Each objSolution In Solutions.Items.Values
          For Each objAutomation In objSolution.Automations.Items.Values
            For Each objAction In objAutomation.ActionList.List

              If objAction.ClassName = "Call" Then
                objCall = objAction.ActionObject
                If objCall.AutomationId = Me._id Then
                  ' Needs ThisSolution; without one the first match throws and the Catch returns
                  ' an empty list.
                  If objSolution._id <> Me.ThisSolution._id Then
                    strSubAutomation = $"{objSolution.Name}: {objAutomation.Name}"
                  Else
                    strSubAutomation = $"{objAutomation.Name}"
                  End If
                  If Not objAutomation.Enabled Then strSubAutomation &= " (Disabled)"
                  If objSolution.IsLibrary Then strSubAutomation &= " (Library)"

                  If Not lstRet.Contains(strSubAutomation) Then
                    lstRet.Add(strSubAutomation)
                  End If
                End If
              End If
            Next
          Next
        Next

        Return lstRet
      Catch
        Return New List(Of String)
      End Try
    End Get
  End Property

#End Region

#Region "Formatted for HTML"

  ''' <summary>
  ''' Turns the action XAML into a standalone HTML page by literal replacements, so any change to
  ''' the XAML text breaks the matching.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property Html As String
    Get
      Try
        Dim strRet As String
        ' The heading div is joined to the XAML first, so the StackPanel root replacement applies
        ' to the combined text.
        strRet = $"<div {Css("Automation")}>{Name.HTMLEncode}</div>{vbCrLf}{Me.ActionList.Xaml}" _
                  .Replace("<StackPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">",
                           $"<div {Css("Body")}>")
        strRet = strRet.Replace("</StackPanel>", "</div>")
        strRet = strRet.Replace("<WrapPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" Style=""{DynamicResource ActionRowWrap}"">", "<div>")
        strRet = strRet.Replace("</WrapPanel>", "</div>")
        strRet = strRet.Replace("<Border Padding=""0,0,0,0"">", "<div>")
        strRet = strRet.Replace("</Border>", "</div>")
        strRet = strRet.Replace("<TextBlock>", "<span>")
        strRet = strRet.Replace("</TextBlock>", "</span>")
        strRet = strRet.Replace(" FontWeight=""Medium""", "")
        strRet = strRet.Replace(" FontWeight=""{DynamicResource ThemeSyntaxBold}""", "")
        ' Removes the heading attribute pair wherever it appears in the combined text.
        strRet = strRet.Replace(" Margin=""0,5,0,5"" FontWeight=""Bold""", "")
        Dim i As Integer
        Dim intIndent As Integer
        ' Replaces indented Borders from 10 to 200 px, in steps of 10, with margin divs; for
        ' example Padding "30,0,0,0" becomes margin-left:30px. The loop stops early once no Border
        ' Padding text remains.
        For intIndent = 1 To 20
          If strRet.Contains("<Border Padding=") = False Then Exit For
          i = intIndent * 10
          Dim strItem As String
          strItem = $"<Border Padding=""{i},0,0,0"">"
          If strRet.Contains(strItem) Then
            strRet = strRet.Replace(strItem, $"<div style=""margin-left:{i}px;"">")
          End If
        Next

        ' Style references become inline style attributes from Css, because the theme resources do
        ' not exist outside the XAML.
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxDescription}""", Css("SyntaxDescription"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxDescriptionDisabled}""", Css("SyntaxDescriptionDisabled"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxText}""", Css("SyntaxText"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxParam1}""", Css("SyntaxParam1"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxParam2}""", Css("SyntaxParam2"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxParam3}""", Css("SyntaxParam3"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxIfBlock}""", Css("SyntaxIfBlock"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxIfOperator}""", Css("SyntaxIfOperator"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxIfVar}""", Css("SyntaxIfVar"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxAssignTo}""", Css("SyntaxAssignTo"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxLabel}""", Css("SyntaxLabel"))
        strRet = strRet.Replace("Style=""{DynamicResource SyntaxComment}""", Css("SyntaxComment"))
        ' Runs after the plain "<TextBlock>" replacement, so it only catches TextBlocks that carry
        ' attributes.
        strRet = strRet.Replace("<TextBlock ", "<span ")
        strRet = strRet.Replace(" </span>", "</span>")
        strRet = HtmlHead.Replace("%body%", strRet)
        ' Empty divs collapse to zero height in a browser, so a non-breaking space keeps blank
        ' rows visible.
        strRet = strRet.Replace("<div></div>", "<div>&nbsp;</div>")
        Return RedIndent(strRet)
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Reads the action XAML line by line and strips the markup. A closing WrapPanel becomes a line
  ''' break and a closing TextBlock becomes a space, so output lines come only from WrapPanel ends.
  ''' Entities are decoded at the end, for example &amp;amp; back to &amp;.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property PlainText As String
    Get
      Try
        Dim lstParts = Me.ActionList.Xaml.SplitToListCrLf(False)
        Dim sbNew As New StringBuilder
        For Each strPart In lstParts
          strPart = strPart.Trim
          'lookout for indent changes
          strPart = strPart.Replace("<StackPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">", "")
          strPart = strPart.Replace("<WrapPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" Style=""{DynamicResource ActionRowWrap}"">", "")
          strPart = strPart.Replace("</WrapPanel>", vbCrLf)
          strPart = strPart.Replace("</Border>", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxDescription}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxComment}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxText}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxParam1}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxParam2}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxParam3}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxAssignTo}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxIfBlock}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxIfOperator}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxIfVar}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxLabel}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource SyntaxDisabled}""", "")

          strPart = strPart.Replace("Style=""{DynamicResource ThemeSyntaxBold}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource ThemeSyntaxNormal}""", "")
          strPart = strPart.Replace("Style=""{DynamicResource ThemeSyntaxMedium}""", "")
          strPart = strPart.Replace("FontWeight=""{DynamicResource ThemeSyntaxNormal}""", "")
          strPart = strPart.Replace("FontWeight=""{DynamicResource ThemeSyntaxBold}""", "")
          strPart = strPart.Replace("FontWeight=""{DynamicResource ThemeSyntaxMedium}""", "")

          strPart = strPart.Replace("<TextBlock>", "")
          strPart = strPart.Replace("<TextBlock >", "")
          strPart = strPart.Replace("<TextBlock  >", "")
          strPart = strPart.Replace("</TextBlock>", " ")
          strPart = strPart.Replace("</StackPanel>", "")
          ' In VB a Dim with no initializer inside a loop keeps its value between iterations. The
          ' level set by a Border line therefore indents every following line until the next
          ' Border line.
          Dim intIndent As Integer
          ' Only exact Border lines from 0 to 80 px map to levels 0 to 8 and are consumed; a line
          ' like "<Border Padding=""20,0,0,0"">" sets level 2, which gives four spaces.
          Select Case strPart
            Case "<Border Padding=""0,0,0,0"">"
              intIndent = 0
              strPart = ""
            Case "<Border Padding=""10,0,0,0"">"
              intIndent = 1
              strPart = ""
            Case "<Border Padding=""20,0,0,0"">"
              intIndent = 2
              strPart = ""
            Case "<Border Padding=""30,0,0,0"">"
              intIndent = 3
              strPart = ""
            Case "<Border Padding=""40,0,0,0"">"
              intIndent = 4
              strPart = ""
            Case "<Border Padding=""50,0,0,0"">"
              intIndent = 5
              strPart = ""
            Case "<Border Padding=""60,0,0,0"">"
              intIndent = 6
              strPart = ""
            Case "<Border Padding=""70,0,0,0"">"
              intIndent = 7
              strPart = ""
            Case "<Border Padding=""80,0,0,0"">"
              intIndent = 8
              strPart = ""
          End Select
          If strPart.Length > 0 Then
            strPart = strPart.Replace(vbTab, "  ")
            If intIndent > 0 Then
              strPart = New String(" ", intIndent * 2) & strPart
            End If
            sbNew.Append(strPart)
          End If
        Next
        Return sbNew.ToString.HTMLDecode
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns a complete style="..." attribute for a known name, or "" for any other name, in which
  ''' case the replaced attribute simply disappears.
  ''' </summary>
  Private ReadOnly Property Css(ClassName As String) As String
    Get
      Dim strStyle As String = ""

      Select Case ClassName
        Case "Body"
          strStyle = "font-family:Segoe UI;" &
                     "-webkit-font-smoothing:antialiased;" &
                     "font-size:13px;" &
                     "color:#333333;" &
                     "line-height: 1.7;"
        Case "SyntaxDescription"
          strStyle = "color: #333333;" &
                     "font-weight:bold;" &
                     "margin-right:5px;"
        Case "SyntaxDescriptionDisabled"
          strStyle = "color:gray;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxText"
          strStyle = "color:#333333;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxParam1"
          strStyle = "color:blue;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxParam2"
          strStyle = "color:#74531f;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxParam3"
          strStyle = "color:#2bb6e2;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxComment"
          strStyle = "color:green;" &
                     "margin-right:5px;"
        Case "SyntaxAssignTo"
          strStyle = "color:#a31515;" &
                     "font-weight:bolder;" &
                     "margin-right:5px;"
        Case "SyntaxIfBlock"
          strStyle = "color:#8f08c4;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxIfOperator"
          strStyle = "color:black;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxIfVar"
          strStyle = "color:#1f377f;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "SyntaxLabel"
          strStyle = "color:#74531f;" &
                     "margin-right:5px;" &
                     "font-weight:600;"
        Case "Automation"
          strStyle = "font-family:Segoe UI;" &
                     "color:#333333;" &
                     "font-size:14px;" &
                     "font-weight:bold;margin-bottom:10px;"
        Case Else
          Return ""
      End Select

      ' Chr(34) supplies the double quotes around the style value.
      Return $"style={Chr(34)}{strStyle}{Chr(34)}"
    End Get

  End Property

  ''' <summary>
  ''' Page template whose %name% becomes the encoded automation name; Html fills %body% afterwards.
  ''' </summary>
  Private ReadOnly Property HtmlHead As String
    Get
      Return ("<!DOCTYPE html>" & vbLf &
              "<html>" & vbLf &
              "  <head>" & vbLf &
              "    <meta charset=""utf-8"">" & vbLf &
              "    <meta name=""viewport"" content=""width=device-width, initial-scale=1, shrink-to-fit=no"">" & vbLf &
              vbTab & "<title>%name%</title>" & vbLf &
              "  </head>" & vbLf &
              "  <body>" & vbLf &
              "    %body%" & vbLf &
              "  </body>" & vbLf &
              "</html>").Replace("%name%", Name.HTMLEncode)
    End Get
  End Property

  ''' <summary>
  ''' Re-indents the page by two spaces per level, after trimming each line and dropping blank ones.
  ''' Closing lines lower the level before they are written, and opening lines raise it after, so an
  ''' open/close pair lines up. A negative level gives no indent, and any error returns the input
  ''' unchanged.
  ''' </summary>
  Private Function RedIndent(HTML As String) As String
    Try
      Dim lstHTML As List(Of String) = HTML.SplitToListCrLf(False)
      Dim strLine As String
      Dim sbNew As New StringBuilder
      Dim intInd As Integer
      Dim strInd As String

      For Each strLine In lstHTML

        strLine = strLine.Trim
        If strLine.Length = 0 Then Continue For
        If strLine = "</html>" Then intInd -= 1
        If strLine = "</head>" Then intInd -= 1
        If strLine = "</body>" Then intInd -= 1
        If strLine = "</div>" Then intInd -= 1
        If strLine = "</span>" Then intInd -= 1
        If strLine = "</style>" Then intInd -= 1
        ' A line ending in "</span></div>" that did not open its own div closes a div begun on an
        ' earlier line, so it also steps back one level.
        If strLine.EndsWith("</span></div>") And strLine.StartsWith("<div><span") = False Then
          intInd -= 1
        End If
        If intInd > 0 Then
          strInd = New String("-", intInd)
          strInd = strInd.Replace("-", "  ")
        Else
          strInd = ""
        End If
        sbNew.AppendLine($"{strInd}{strLine}")
        If strLine.StartsWith("<html ") Then intInd = 1
        If strLine = "<head>" Then intInd += 1
        If strLine.StartsWith("<body") Then intInd += 1
        If strLine.StartsWith("<style") Then intInd += 1
        ' A div opened and closed on the same line does not change the level.
        If strLine.StartsWith("<div>") And strLine.Contains("</div>") = False Then intInd += 1
        If strLine.StartsWith("<div style") And strLine.EndsWith("</div>") = False Then
          intInd += 1
        End If
        If strLine.StartsWith("<span>") And strLine.Contains("</span>") = False Then intInd += 1

      Next
      Return sbNew.ToString
    Catch
      Return HTML
    End Try


  End Function

#End Region


#End Region

  ''' <summary>
  ''' Replaces the solution's constants in data. Empty input, or no solution, returns data
  ''' untouched, and so does a failure.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property ReplaceSolutionConstants(data As String) As String
    Get
      Try
        If String.IsNullOrEmpty(data) = False Then
          If Me.Solution IsNot Nothing Then
            Return Me.Solution.ReplaceSolutionConstants(data)
          Else
            Return data
          End If
        Else
          Return data
        End If
      Catch
        Return data
      End Try
    End Get
  End Property


  ''' <summary>
  ''' Same replacement as ReplaceSolutionConstants, then OleDB strings also go through
  ''' ConnectionStringOLEDBProviderReplaced. Unlike that property, empty input or a failure returns
  ''' "".
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property ReplaceSolutionConstantsConnectionString(data As String, DBType As DatabaseType) As String
    Get
      Try

        If String.IsNullOrEmpty(data) = False Then
          Dim strRet As String
          If Me.Solution IsNot Nothing Then
            strRet = Me.Solution.ReplaceSolutionConstants(data)
          Else
            strRet = data
          End If
          If DBType = DatabaseType.OleDB Then
            strRet = strRet.ConnectionStringOLEDBProviderReplaced
          End If
          Return strRet
        Else
          Return ""
        End If
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Refreshes the display name on each Call action. The automation is looked up in this solution
  ''' first and then in LibrarySolution with a "Library: " prefix; when neither has it, the "NO
  ''' AUTOMATION!" marker stays. An exception ends the loop quietly and leaves later actions
  ''' unrefreshed.
  ''' </summary>
  Public Sub RefreshCalledAutomationNames(LibrarySolution As clsSolution)


    Dim objAction As clsAction
    Dim objCall As clsActionCallAutomation
    Dim objAutomation As clsAutomation
    Try
      For Each objAction In Me.ActionList.List
        If objAction.ClassName = "Call" Then
          objCall = TryCast(objAction.ActionObject, clsActionCallAutomation)
          If objCall IsNot Nothing Then
            objCall.AutomationName = "NO AUTOMATION!"
            objAutomation = ThisSolution.Automations(objCall.AutomationId)
            If objAutomation IsNot Nothing Then
              objCall.AutomationName = objAutomation.Name
            Else
              If LibrarySolution IsNot Nothing Then
                objAutomation = LibrarySolution.Automations(objCall.AutomationId)
                If objAutomation IsNot Nothing Then
                  objCall.AutomationName = $"Library: {objAutomation.Name}"
                End If
              End If
            End If
          End If
        End If
      Next
    Catch
    End Try

  End Sub

  ''' <summary>
  ''' Raw address text behind SMTPEmailAddresses; SMTPIncomingAddresses parses it.
  ''' </summary>
  Dim strSMTPIncoming As String = ""

  Public Property SMTPEmailAddresses As String
    Get
      Return strSMTPIncoming
    End Get
    Set(value As String)
      ' The parsed list is discarded only when the text really changes, so setting the same value
      ' keeps the cache.
      If strSMTPIncoming <> value Then
        strSMTPIncoming = value
        lstSMTPIncoming = Nothing
      End If

    End Set
  End Property

  Dim lstSMTPIncoming As List(Of String)

  ''' <summary>
  ''' Splits the text on commas, semicolons and line breaks, trims each entry and skips empty ones.
  ''' Entries without "@" get "@" and the configured SMTP server host appended. Exact duplicates are
  ''' kept once, so "sales, sales;" yields a single entry: sales followed by @ and that host.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property SMTPIncomingAddresses As List(Of String)
    Get
      Try
        If lstSMTPIncoming Is Nothing Then
          lstSMTPIncoming = New List(Of String)
          If String.IsNullOrEmpty(strSMTPIncoming) = False Then
            Dim lstSMTP As List(Of String)
            lstSMTP = strSMTPIncoming.Replace(",", vbLf).Replace(";", vbLf).SplitToListCrLf(False)
            For Each strAddress In lstSMTP
              strAddress = strAddress.TrimBlanks
              If strAddress.Length > 0 Then
                If Not strAddress.Contains("@") Then
                  strAddress &= $"@{TGlobals.LocalSettings.Settings.SMTPServerHost}"
                End If
                If lstSMTPIncoming.Contains(strAddress) = False Then lstSMTPIncoming.Add(strAddress)
              End If
            Next

          End If
        End If
        Return lstSMTPIncoming
      Catch
        Return Nothing
      End Try
    End Get
  End Property

#Region "Helper Methods"

  ''' <summary>
  ''' Cached folder path; SetSolution and ClearForReload empty it so the next read rebuilds it.
  ''' </summary>
  Dim strTempPath As String = ""
  ''' <summary>
  ''' Built as temp root + Truncate(file-safe Name, 20) + "_" + _id + "\" and created if it is
  ''' missing. If creating it fails, the shared temp root itself is cached and returned.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> ReadOnly Property TempPath As String
    Get
      Try
        If strTempPath.Length = 0 Then
          strTempPath = $"{TGlobals.LocalSettings.TempPath}{Truncate(Name.PrepareFileName("_", False, False), 20)}_{_id}\"
          If IO.Directory.Exists(strTempPath) = False Then
            Try
              IO.Directory.CreateDirectory(strTempPath)
            Catch
              strTempPath = TGlobals.LocalSettings.TempPath
            End Try

          End If
        End If
        Return strTempPath
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Rebuilds the same path as TempPath from the current Name and _id and deletes it recursively.
  ''' It returns True only when that folder existed and was removed.
  ''' </summary>
  Public Function DeleteTempPath() As Boolean
    'This would delete the folder and any files contained
    Dim strPath As String
    Try

      strPath = $"{TGlobals.LocalSettings.TempPath}{Truncate(Name.PrepareFileName("_", False, False), 20)}_{_id}\"
      If IO.Directory.Exists(strPath) Then
        IO.Directory.Delete(strPath, True)
        Return True
      Else
        Return False
      End If
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Produces a message body from survey answers in the form the named extract-field actions parse.
  ''' JSON-extracting fields are gathered into one JSON object written after the text lines,
  ''' built-in extractions are skipped, and unknown field names add nothing. Nothing passed in gives
  ''' "".
  ''' </summary>
  <JsonIgnore> <BsonIgnore> ReadOnly Property MessageBodyForSurveyFieldValues(SurveyFields As List(Of clsActionValidationSurveyField)) As String
    Get
      Try
        If SurveyFields Is Nothing = False Then
          Dim sb As New StringBuilder
          Dim json As New Chilkat.JsonObject
          Dim BuildJSON As Boolean
          Dim objField As clsActionValidationSurveyField

          Dim objAction As clsActionExtractField
          Dim dateValue As Date
          Dim strUntil As String = ""
          For Each objField In SurveyFields
            objAction = Me.ActionList.ExtractFieldForName(objField.FieldName)
            If objAction IsNot Nothing Then
              If objAction.ExtractJson Then
                BuildJSON = True
                Select Case objField.FieldType.ToLower
                  Case "boolean"
                    json.UpdateBool(objAction.ExtractJsonPath, BoolFromString(objField.Value))
                  Case "date", "datetime"
                    dateValue = DateFromString(objField.Value)
                    json.UpdateString(objAction.ExtractJsonPath, dateValue.DateAndTimeStringJsonFormat)
                  Case "number", "decimal", "currency", "integer", "smallint"
                    ' Only a non-empty value that Val reads as greater than zero is written as
                    ' given. For example, "-5" and "abc" are both written as 0.
                    If objField.Value.Length > 0 Then
                      If Val(objField.Value) > 0 Then
                        json.UpdateNumber(objAction.ExtractJsonPath, objField.Value)
                      Else
                        json.UpdateNumber(objAction.ExtractJsonPath, "0")
                      End If

                    Else
                      json.UpdateNumber(objAction.ExtractJsonPath, "0")
                    End If

                  Case Else
                    json.UpdateString(objAction.ExtractJsonPath, objField.Value)
                End Select

              Else
                If objAction.ExtractBuiltIn = False Then
                  If objAction.Until_EndTag Then
                    ' LookFor is treated as an opening tag; dropping its first character builds
                    ' the closing tag, so "<Total>" gives "</Total>".
                    sb.AppendLine($"{objAction.LookFor}{objField.Value}{$"</{objAction.LookFor.Substring(1)}"}")
                  Else
                    ' Writes the label and optional second label with parser markers shown as "|",
                    ' followed by the value, so the parser finds them in order.
                    sb.Append($"{objAction.LookFor.ReplaceParserMarkers("|")}{IIf(objAction.ThenLookFor.Length > 0, $" {objAction.ThenLookFor.ReplaceParserMarkers("|")}", "")}")
                    sb.Append(" ")
                    sb.Append(objField.Value)
                    ' Terminators that end at a line, the body end or a blank line are satisfied
                    ' by a line break.
                    If objAction.Until_EndOfLine Or objAction.Until_EndOfBody Or objAction.Until_NextBlankLine Then
                      sb.AppendLine()
                    Else
                      If objAction.UntilAnyOfTheseChars.Length > 0 Then
                        strUntil = objAction.UntilAnyOfTheseChars.ReplaceParserMarkers("|")
                        If strUntil.Length > 0 Then
                          If strUntil.Contains(vbLf) Or strUntil.Contains(vbCr) Then
                            sb.AppendLine()
                          Else
                            ' Only the first terminator character is written after a space. For
                            ' example ";," gives " ;", and a space terminator trims away, leaving
                            ' only the space.
                            strUntil = strUntil.Substring(0, 1).Trim
                            sb.Append($" {strUntil}")
                          End If

                        Else
                          sb.Append(" ")
                        End If
                      Else
                        If objAction.Until_TheseWords Then
                          strUntil = objAction.UntilTheseWords.ReplaceParserMarkers("|")
                          sb.Append($" {strUntil}")
                        End If
                      End If
                    End If
                  End If
                End If
              End If
            End If
          Next
          ' Chilkat emits the JSON indented because EmitCompact is False, and it follows any text
          ' lines.
          If BuildJSON Then
            json.EmitCompact = False
            sb.Append(json.Emit)
          End If
          Return sb.ToString.Trim
        Else
          Return ""
        End If

      Catch
        Return ""
      End Try
    End Get
  End Property


#End Region

  ''' <summary>
  ''' MemberwiseClone makes a shallow copy with the same _id. ActionList, ProcessInfo, the cached
  ''' lists and the solution link are shared with the original, not duplicated.
  ''' </summary>
  Public Function Clone() As clsAutomation
    Try
      Dim refR As New clsAutomation
      Return CType(Me.MemberwiseClone(), clsAutomation)
    Catch
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Searches the JSON form from ToString, so members marked JsonIgnore are never matched.
  ''' </summary>
  <JsonIgnore> <BsonIgnore> Public ReadOnly Property ContainsPropertyValue(SearchText As String) As Boolean
    Get

      Try
        Return ToString.JsonContainsPropertyValue(SearchText)


      Catch
        Return False
      End Try
    End Get

  End Property

  ''' <summary>
  ''' Full JSON with the shared JsonSettings; ContainsPropertyValue searches this form.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
  End Function

  ''' <summary>
  ''' Same serialization with JsonSettingsCompressed.
  ''' </summary>
  Public Function ToStringCompressed() As String
    Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
  End Function

End Class
