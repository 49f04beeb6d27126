''' <summary>
''' Holds the settings for several kinds of message source (database pull, EWS, file pickup, Gmail,
''' IMAP and Mongo) as properties with defaults, mostly empty strings. Only the file-pickup settings
''' carry behaviour: its public methods append steps to an automation's ActionList, and the order of
''' their Create calls is the order of the generated steps. CreateFilePickupExtractedFields emits a
''' comment and then one JSON extraction per file attribute. CreateFilePickupAddVectors emits
''' text-conversion steps, a blank-text check and a vector store keyed by %Path%, and the Attach
''' setting chooses which branch it builds.
''' </summary>
Public Class clsMessageSourceTypeDBPull
    Property Connection As clsActionDatabaseConnection
    Property SQL As String = ""
    Property Params As String = ""
    Property UidField As String = ""
    Property MsgBody As Boolean = True
    ''' <summary>
    ''' The defaults are templates built from %Name% tokens, the same token style the generated
    ''' actions below use.
    ''' </summary>
    Property MsgFrom As String = "%LastDatabaseId%@%TableName%"
    Property MsgDate As String = "%Now%"
    Property MsgSubject As String = "%TableName% (%LastDatabaseId%)"
    Property MsgJson As Boolean = True
    Property MsgField As String = ""
    Property Delete As Boolean
    Property UpdateField As String = ""
    Property UpdateValue As String = ""
    Property FieldHelper As String = ""
End Class

Public Class clsMessageSourceTypeEws
    Property Url As String = ""
    Property Username As String = ""
    Property Password As String = ""
    Property OtherMailbox As String = ""
    Property MailFolder As String = ""
    Property MailFolderSelectedID As String = ""
    Property Move As Boolean
    Property MoveToFolder As String = ""
    Property DeleteProcessed As Boolean
End Class

Public Class clsMessageSourceTypeFilePickup
    Property Folder As String = ""
    Property SubFolders As Boolean
    Property Mask As String = "*.*"
    Property Delete As Boolean
    Property Attach As Boolean
    Property CSVExcelSingleMessages As Boolean
    Property WorkSheet As String = ""
    Property HeaderRow As Integer = 1
    Property CSVNoHeader As Boolean
    Property CSVReadFromCells As Boolean
    Property CSVCellNames As String = ""
    Property CSVCellsOnlyCheckIfModified As Boolean
    Property UseSchedule As Boolean
    ''' <summary>
    ''' Example of the JSON the extracted fields read. Each key matches a field created below: Size
    ''' is numeric, and Created and Modified are dates.
    ''' </summary>
    Private ReadOnly Property SampleJson As String
        Get
            Return "{
  ""Path"": ""C:\\Sample\\SampleFile.exe"",
  ""Name"": ""Sample.exe"",
  ""Extension"": ""exe"",
  ""Size"": 167815264,
  ""Created"": ""2020-11-20 14:58:02"",
  ""Modified"": ""2020-11-20 14:58:05"",
  ""Description"": ""Sample file description"",
  ""CompanyName"": ""Sample company"",
  ""Version"": ""1.2.345.6"",
  ""Product"": ""Sample product""
}"
        End Get
    End Property
    Public Sub CreateFilePickupExtractedFields(ThisAutomation As clsAutomation)
        'Extract the file data
        CType(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = "Extract File Data"
        'Create fields
        FilePickupExtractedField(ThisAutomation, "Path").HelperMessage = SampleJson
        FilePickupExtractedField(ThisAutomation, "Name")
        FilePickupExtractedField(ThisAutomation, "Extension")
        ' The skipped third argument leaves IsDate False, so only IsLong is set and Size is typed
        ' as numeric. The next two lines set IsDate instead.
        FilePickupExtractedField(ThisAutomation, "Size", , True)
        FilePickupExtractedField(ThisAutomation, "Created", True)
        FilePickupExtractedField(ThisAutomation, "Modified", True)
        FilePickupExtractedField(ThisAutomation, "Description")
        FilePickupExtractedField(ThisAutomation, "CompanyName")
        FilePickupExtractedField(ThisAutomation, "Version")
        FilePickupExtractedField(ThisAutomation, "Product")
    End Sub

    Public Sub CreateFilePickupAddVectors(ThisAutomation As clsAutomation, CollectionName As String)

        ThisAutomation.ActionList.AddComment("")
        ThisAutomation.ActionList.AddComment("Convert Document To Text")
        'If not attaching, convert into content into DocumentText
        'Get the extension if not attaching
        Dim NewAction = ThisAutomation.ActionList.Create("Set")
        Dim Action = CType(NewAction.ActionObject, clsActionSet)
        Action.Name = "DocumentText"

        If (Not Attach) Then
            'Get the extension
            NewAction = ThisAutomation.ActionList.Create("Set")
            Action = CType(NewAction.ActionObject, clsActionSet)
            Action.Name = "Extension"
            Action.Value = "%Path%"
            Action.Operation = clsActionSet.SetActionOperationType.FileExtension
            'Only extract body for specific items
            NewAction = ThisAutomation.ActionList.Create("If")
            Dim NewCondition As New clsConditionLine
            NewCondition.IsOperator = IsOperatorType.ContainsOneOf
            NewCondition.IfValue = "%Extension%"
            ' The list is tab-separated, and ContainsOneOf tests %Extension% against its entries.
            ' For example, pdf is listed, so a PDF is converted, while an exe skips conversion and
            ' leaves DocumentText unchanged.
            NewCondition.IsValue = "pdf" & vbTab & "doc" & vbTab & "docx" & vbTab & "rtf" & vbTab & "odt" & vbTab & "txt" & vbTab & "md" & vbTab & "html" & vbTab & "htm" & vbTab & "xls" & vbTab & "xlsx"
            NewAction.Condition.Add(NewCondition)
            'Get doc text
            NewAction = ThisAutomation.ActionList.Create("DocumentToText")
            Dim NewDoc = CType(NewAction.ActionObject, clsActionDocumentToText)
            NewDoc.Files.Files.Add("%Path%")
            NewDoc.AssignTo = "%DocumentText%"
            NewDoc.RemoveRepeatedBlankLines = True
            NewDoc.AddPageMarkers = True
            NewDoc.PDFImageOnlyOCR = True

            'Still within the if
            NewAction = ThisAutomation.ActionList.Create("EndIf")
            'End the 'If
        Else
            'Use the message body as the document text
            Action.Value = "%Msg_Body%"
            Action.Operation = clsActionSet.SetActionOperationType.GroupReplace
            'Create the path as the subject for good measure
            NewAction = ThisAutomation.ActionList.Create("Set")
            Action = CType(NewAction.ActionObject, clsActionSet)
            Action.Name = "Path"
            Action.Value = "%Msg_Subject%"
            Action.Operation = clsActionSet.SetActionOperationType.FileSanitize
        End If


        'Add to the doc text if there's anything in there
        ThisAutomation.ActionList.AddComment("")
        ' Storage is wrapped in this If, so blank text skips the vector step and reaches the Else
        ' return instead.
        Dim NewIf = ThisAutomation.ActionList.Create("If")
        Dim NewIfCondition As New clsConditionLine
        NewIfCondition.IsOperator = IsOperatorType.IsNotBlank
        NewIfCondition.IfValue = "%DocumentText%"
        NewIf.Condition.Add(NewIfCondition)
        NewAction = ThisAutomation.ActionList.Create("Set")
        Action = CType(NewAction.ActionObject, clsActionSet)
        Action.Name = "DocumentText"
        ' The date token depends on Attach. For example, with Attach False the text becomes
        ' "Dated: %Modified%", a line break, "Source: %Path%", a blank line, then the original
        ' %DocumentText%.
        Action.Value = "Dated: " & IIf(Attach = False, "%Modified%", "%Msg_Date%") & vbCrLf &
                        "Source: %Path%" & vbCrLf & vbCrLf &
                        "%DocumentText%"
        ThisAutomation.ActionList.AddComment("Store In Vector Database")
        NewAction = ThisAutomation.ActionList.Create("VectorDB")
        Dim NewVector = CType(NewAction.ActionObject, clsActionVectorDB)
        NewVector.CollectionName = CollectionName
        ' Both the key and the stored text come from fields set by the earlier steps. Embeddings
        ' are requested for the text.
        NewVector.Key = "%Path%"
        NewVector.Value = "%DocumentText%"
        NewVector.GetEmbeddings = True
        ThisAutomation.ActionList.AddReturn("Added %Path%")
        ' The Then branch returns "Added %Path%", the Else branch returns a no-text message, and
        ' the EndIf closes the If created above.
        NewAction = ThisAutomation.ActionList.Create("Else")
        ThisAutomation.ActionList.AddReturn("No text added for %Path%")
        NewAction = ThisAutomation.ActionList.Create("EndIf")
    End Sub
    ''' <summary>
    ''' Any failure while creating the action returns Nothing instead of throwing. If IsDate and
    ''' IsLong are both true, the number type wins because it is assigned last.
    ''' </summary>
    Private Function FilePickupExtractedField(ThisAutomation As clsAutomation, ExtractFrom As String, Optional IsDate As Boolean = False, Optional IsLong As Boolean = False) As clsActionExtractField
        Try
            Dim A = CType(ThisAutomation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
            A.Name = ExtractFrom
            A.ExtractJson = True
            ' The name, the JSON path and the inserted field name are the same string. For
            ' example, "Size" reads the Size key and stores the value into a field named Size.
            A.ExtractJsonPath = ExtractFrom
            A.InsertFieldName = ExtractFrom
            If IsDate Then
                A.FieldType = ExtractFieldType.TypeDate
            End If
            If IsLong Then
                A.FieldType = ExtractFieldType.TypeNumeric
            End If
            Return A
        Catch
            Return Nothing
        End Try
    End Function

End Class

Public Class clsMessageSourceTypeGmail
    Property Token As clsAuthOAuthToken
    Property Folder As String = ""
    Property MoveProcessed As Boolean
    Property MoveToFolder As String = ""
    Property FolderSelectedID As String = ""
    Property DeleteProcessed As Boolean
    ''' <summary>
    ''' When deletion is enabled, trashing is the default.
    ''' </summary>
    Property DeleteToTrash As Boolean = True
End Class

Public Class clsMessageSourceTypeImap
    Property Server As String = ""
    ''' <summary>
    ''' 993 is the standard port for IMAP over SSL, which matches SSL defaulting to True.
    ''' </summary>
    Property Port As Integer = 993
    Property Account As String = ""
    Property Password As String = ""
    Property Folder As String = ""
    Property Move As Boolean
    Property MoveToFolder As String = ""
    Property DeleteAll As Boolean
    Property MarkAsRead As Boolean
    Property SSL As Boolean = True
    Property ServerIDs As Boolean
    Property NoPauseOnThrottle As Boolean
    Property OAuth As clsActionOAuth
End Class

Public Class clsMessageSourceTypeMongo
    Property Connection As String = "mongodb://localhost:27017"
    Property Database As String = ""
    Property Collection As String = ""
    ''' <summary>
    ''' The default query selects documents whose _id is greater than the %LastDatabaseId% token.
    ''' The default sort orders them ascending by _id, and Limit defaults to 1000.
    ''' </summary>
    Property Query As String = "{ ""_id"": { ""$gt"": ""%LastDatabaseId%"" } }"
    Property Project As String = "{}"
    Property Sort As String = "{ ""_id"": 1 }"
    Property Limit As Integer = 1000
End Class
