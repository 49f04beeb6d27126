Public Class clsActionXeroContact

    'Class for support of Xero Contact CRUD Actions

    Public Property _id As String = TGlobals.UniqueKey 'unique key which allows the Action to be accessed by other Classes and Apis
    Public Property ClassName As String = "XeroContact" 'name of the assembly object type for this class
    Public Property ClassDesc As String = "Xero Contact" 'printable name of this class 
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public Property ClassGroup As String = "Xero"
    'Specific class property declarations
    Public Property Token As clsAuthOAuthToken 'the Auth Token Bearer to be passed to Xero API
    ''' <summary>
    ''' OperationName maps these codes. Any other value shows an empty operation name and falls to
    ''' the Case Else branch below.
    ''' </summary>
    Public Property Operation As Integer '0=Get,1=Create, 2=Update, 3=Add Note, 4=Add Attachment
    Public Property Note As String = "" 'if adding a note, the note text
    Public Property Attachment As String = "" 'if adding an attachment, the file to attach
    Public Property WhereField As String = "Name" 'field and value of contact to update in Xero
    Public Property WhereValue As String = ""
    Public Property Assignments As String = ""
    Public Property AssignJson As String = ""
    Public Property AssignResultTo As String = ""
    'End specific class properties
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Any exception while building the summary returns the error text instead of throwing,
            ' so the summary never fails outright.
            Try
                'return layout description
                Dim sDetails As String = ""

                ' Without a token the summary shows "Not Connected" instead of a company name.
                If Me.Token IsNot Nothing Then
                    sDetails = TGlobals.MarkUp("For Company") & _
                           TGlobals.MarkUp(Me.Token.user_displayName, TGlobals.Theme.SyntaxColor.Param3)
                Else
                    sDetails = TGlobals.MarkUp("Not Connected", TGlobals.Theme.SyntaxColor.Param3)
                End If
                sDetails += TGlobals.MarkUp(Me.OperationName)
                ' The Where clause is shown only when WhereField is non-empty. It defaults to
                ' "Name".
                If WhereField.Length > 0 Then
                    sDetails += TGlobals.MarkUp("Where") & _
                          TGlobals.MarkUp(WhereField, TGlobals.Theme.SyntaxColor.IfBlock) & _
                          TGlobals.MarkUp("=", TGlobals.Theme.SyntaxColor.IfOperator) & _
                          TGlobals.MarkUp(WhereValue, TGlobals.Theme.SyntaxColor.IfVar)
                End If

                ' Add Note and Add Attachment show only the note or the file, never the
                ' assignments or the Json target.
                Select Case Me.Operation
                    Case 3 'add note
                        'show the note in the action description
                        sDetails += TGlobals.MarkUp(Me.Note.EncloseInQuotes(), TGlobals.Theme.SyntaxColor.Param1)
                    Case 4 'add attachment
                        'show the file path in the action description
                        sDetails += TGlobals.MarkUp(Me.Attachment, TGlobals.Theme.SyntaxColor.Param1)

                    Case Else


                        If Me.Assignments.Length > 0 Then
                            sDetails += TGlobals.MarkUp("SET")
                            Dim AssignmentList As New List(Of String)
                            AssignmentList = Me.Assignments.Split(Chr(27)).ToList

                            Dim sAssignmentList As New System.Text.StringBuilder
                            'assume by default the from and to fields are a tab character apart
                            For Each Assignment As String In AssignmentList
                                'assume the first tabbed field is the variable
                                If Assignment.Length > 0 Then
                                    Dim TabMarker As Integer = Assignment.IndexOf(vbTab)
                                    ' Entries with no tab, or that start with a tab, are skipped.
                                    ' Entries are separated by Chr(27).
                                    If TabMarker > 0 Then
                                        If sAssignmentList.Length > 0 Then sAssignmentList.Append(",")
                                        ' The display direction depends on the operation. For Get,
                                        ' the part after the tab goes on the left; for Create and
                                        ' Update, the part before the tab does. For example
                                        ' "Name<tab>CustName" shows as "CustName=Name" for Get and
                                        ' "Name=CustName" for Create.
                                        If Me.Operation = 0 Then ' assume property=value
                                            sAssignmentList.Append($"{Assignment.Substring(TabMarker + 1)}={Assignment.Substring(0, TabMarker)}")
                                        Else 'assume value=property
                                            sAssignmentList.Append($"{Assignment.Substring(0, TabMarker)}={Assignment.Substring(TabMarker + 1)}")
                                        End If
                                    End If

                                End If
                            Next

                            ' The assignment markup is added only when at least one entry was
                            ' valid, so an all-invalid list leaves just "SET".
                            If sAssignmentList.Length > 0 Then
                                sDetails += TGlobals.MarkUp(sAssignmentList.ToString, TGlobals.Theme.SyntaxColor.AssignToColor)
                            End If

                        End If

                        ' Only Get shows where the Json result is assigned.
                        If Me.Operation = 0 Then 'get performs assignments from the result data array
                            sDetails += TGlobals.MarkUpAssignTo(Me.AssignJson, "Assign Json To")
                        End If

                End Select
                ' The result target is shown for every operation and labelled ContactID.
                sDetails += TGlobals.MarkUpAssignTo(Me.AssignResultTo, "ContactID")

                Return sDetails

            Catch
                Return Err.Description
            End Try

        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public ReadOnly Property OperationName As String
        Get
            Select Case Me.Operation
                Case 0
                    Return "Get"
                Case 1
                    Return "Create"
                Case 2
                    Return "Update"
                Case 3
                    Return "Add Note"
                Case 4
                    Return "Add Attachment"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    ''' <summary>
    ''' This returns nine pipe-separated paths with no leading or trailing pipe, so callers supply
    ''' the separators. For example "STREET" gives
    ''' "Addresses[STREET].AddressLine1|…|Addresses[STREET].AttentionTo".
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Private ReadOnly Property AddressFields(AddressType As String) As String
        Get
            'returns a string containing the default assignable fields for Xero Contacts
            Return $"Addresses[{AddressType}].AddressLine1|" & _
                $"Addresses[{AddressType}].AddressLine2|" & _
                $"Addresses[{AddressType}].AddressLine3|" & _
                $"Addresses[{AddressType}].AddressLine4|" & _
                $"Addresses[{AddressType}].City|" & _
                $"Addresses[{AddressType}].Region|" & _
                $"Addresses[{AddressType}].PostalCode|" & _
                $"Addresses[{AddressType}].Country|" & _
                $"Addresses[{AddressType}].AttentionTo"

        End Get
    End Property
    ''' <summary>
    ''' This returns three pipe-separated paths with no outer pipes, for example
    ''' "Phones[FAX].PhoneNumber|Phones[FAX].PhoneAreaCode|Phones[FAX].PhoneCountryCode".
    ''' </summary>
    Private ReadOnly Property PhoneFields(PhoneType As String) As String
        Get
            'returns a string containing the default assignable fields for Xero Contacts

            Return $"Phones[{PhoneType}].PhoneNumber|" & _
                $"Phones[{PhoneType}].PhoneAreaCode|" & _
                $"Phones[{PhoneType}].PhoneCountryCode"

        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public ReadOnly Property ContactFields() As String
        Get
            'returns a string containing the default assignable fields for Xero Contacts
            If Me.Operation = 0 Then 'read includes timestamps
                ' The list starts and ends with "|", so every field name is bounded by pipes. Only
                ' the Get list includes ContactID, UpdatedDateUTC, IsSupplier, IsCustomer,
                ' Balances and HasAttachments.
                Return "|Name|FirstName|LastName|EmailAddress|ContactID|ContactStatus|ContactNumber|AccountNumber|" & _
                        "SkypeUserName|BankAccountDetails|TaxNumber|AccountsReceivableTaxType|AccountsPayableTaxType|" & _
                        $"{AddressFields("POBOX")}|{AddressFields("STREET")}|" & _
                        $"{PhoneFields("DEFAULT")}|{PhoneFields("DDI")}|{PhoneFields("MOBILE")}|{PhoneFields("FAX")}|" & _
                        "IsSupplier|IsCustomer|DefaultCurrency|UpdatedDateUTC|Website|" & _
                        "Balances.AccountsReceivable.Outstanding|" & _
                        "Balances.AccountsReceivable.Overdue|" & _
                        "Balances.AccountsPayable.Outstanding|Balances.AccountsPayable.Overdue|" & _
                        "HasAttachments|" & _
                        "ContactPersons[0].FirstName|ContactPersons[0].LastName|" & _
                        "ContactPersons[0].EmailAddress|" & _
                        "ContactPersons[0].IncludeInEmails|"
            Else
                ' The list for every operation other than Get leaves out the read-only fields.
                Return "|Name|FirstName|LastName|EmailAddress|ContactStatus|ContactNumber|AccountNumber|" & _
                        "SkypeUserName|BankAccountDetails|TaxNumber|AccountsReceivableTaxType|AccountsPayableTaxType|" & _
                        $"{AddressFields("POBOX")}|{AddressFields("STREET")}|" & _
                        $"{PhoneFields("DEFAULT")}|{PhoneFields("DDI")}|{PhoneFields("MOBILE")}|{PhoneFields("FAX")}|" & _
                        "DefaultCurrency|" & _
                        "ContactPersons[0].FirstName|ContactPersons[0].LastName|" & _
                        "ContactPersons[0].EmailAddress|" & _
                        "ContactPersons[0].IncludeInEmails|"
            End If

        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public ReadOnly Property GetUrl As String
        Get
            ' The same endpoint is returned whatever the operation.
            Return "https://api.xero.com/api.xro/2.0/Contacts"
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
