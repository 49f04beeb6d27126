' Two settings classes live here: one holds the configuration of a CSV update action, and one
' describes a single input on an action's settings form. Neither does file or form work itself.
' Both expose read-only properties that build display text from their stored fields. Those
' properties carry JsonIgnore and BsonIgnore, so they are left out of JSON and LiteDB storage.
' clsActionCustomSetting also has a JSON round-trip Clone followed by ClearValue, which gives a
' copy that keeps the definition but drops runtime state.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports LiteDB
Imports ThinkAutomationCoreClasses.TGlobals

''' <summary>
''' The constructor fixes the action's internal name, its default on-screen name and its toolbar
''' group, and takes a fresh key from TGlobals.UniqueKey for _id.
''' </summary>
Public Class clsActionCSV

    Public Sub New()
        ClassName = "CSV" 'Name of the Action (specific to ThinkAutomation engine)
        ClassDesc = "Update CSV" 'Name of the Action shown on screen (user can change)
        ClassGroup = "CSV" 'This is the group in the toolbar that the Action will show in)
        _id = TGlobals.UniqueKey
    End Sub

    Public Property _id As String

    Public Property ClassName As String

    Public Property ClassDesc As String

    ''' <summary>
    ''' Ignored by both serializers, so ClassGroup is never stored and always comes from the
    ''' constructor.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore,
     LiteDB.BsonIgnore>
    Public Property ClassGroup As String

    Public Property FileName As String = "" 'Not shown in the Action builder grid (just for command line scripting)

    Public Property FileFormat As Integer = 2 'CSV/CSVExcel/TSV/TSVExcel ' Not shown in the Action builder grid (just for command line scripting)

    Public Property Delimiter As String = ","

    Public Property LineTerminator As String = "CRLF"

    Public Property DontAddHeader As Boolean

    ''' <summary>
    ''' ActionDescription treats FieldList and HeaderList as tab-separated and shows each tab as a
    ''' comma, so "A&lt;tab&gt;B" displays as "(A,B)".
    ''' </summary>
    Public Property FieldList As String = ""


    Public Property HeaderList As String = ""

    ''' <summary>
    ''' When False, the description shows "(Extracted Fields)" and ignores both lists.
    ''' </summary>
    Public Property CustomFieldList As Boolean

    Public Property AssignTo As String = ""

    Public Property UpdateCSVDataIn As String = ""


    <Newtonsoft.Json.JsonIgnore,
     LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' With On Error Resume Next, a failing statement is skipped and the rest still run, so
            ' a partial description can be returned instead of an exception.
            On Error Resume Next
            Dim sRet As String
            ' The target shown is FileName when it is set, otherwise a "Data In" label followed by
            ' UpdateCSVDataIn.
            If Not String.IsNullOrEmpty(FileName) Then
                sRet = TGlobals.MarkUp(FileName, Theme.SyntaxColor.Param1, False)
            Else
                sRet = TGlobals.MarkUp("Data In", "", False) & TGlobals.MarkUp(UpdateCSVDataIn, Theme.SyntaxColor.Param1, False)
            End If
            If Not CustomFieldList Then
                sRet &= TGlobals.MarkUp("(Extracted Fields)", Theme.SyntaxColor.Param2, False)
            Else
                ' Headers are shown as "(headers)=(fields)" only when a header row is added. For
                ' example, HeaderList "Id<tab>Name" and FieldList "%a%<tab>%b%" give
                ' "(Id,Name)=(%a%,%b%)".
                If Not DontAddHeader Then
                    sRet &= TGlobals.MarkUp($"({HeaderList.Replace(vbTab, ",")})", Theme.SyntaxColor.Param2, False) & TGlobals.MarkUp("=", "", False) & TGlobals.MarkUp($"({FieldList.Replace(vbTab, ",")})", Theme.SyntaxColor.Param2, False)
                Else
                    sRet &= TGlobals.MarkUp($"({FieldList.Replace(vbTab, ",")})", Theme.SyntaxColor.Param2, False)
                End If
            End If
            sRet &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

            Return sRet
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' TGlobals.JsonSettings is used, and ignored members such as ClassGroup and
        ' ActionDescription are left out of the result.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
''' <summary>
''' Describes one input on an action's settings form: its layout, input type, limits, flags, current
''' value and default.
''' </summary>
Public Class clsActionCustomSetting
    Public Property Name As String = ""
    Public Property Label As String = ""
    Public Property LabelOnTop As Boolean
    Public Property HorizontalGroup As Boolean
    Public Property TopMargin As Integer

    Public Property GroupName As String = ""

    Public Property InputType As ActionSettingInputType

    Public Property IsRequired As Boolean
    Public Property IsDisabled As Boolean
    Public Property IsHidden As Boolean

    Public Property IsPassword As Boolean

    ''' <summary>
    ''' IsChanged and IsChangedUI are runtime flags; ClearValue resets both, so clones start
    ''' unchanged.
    ''' </summary>
    Public Property IsChanged As Boolean

    Public Property IsChangedUI As Boolean
    Public Property IsComboEditable As Boolean

    Public Property MaxLength As Integer
    ''' <summary>
    ''' MinMax shows MinNumeric and MaxNumeric only when both are nonzero.
    ''' </summary>
    Public Property MinNumeric As Decimal

    Public Property MaxNumeric As Decimal


    ''' <summary>
    ''' Because Clone round-trips through JSON, this ignored value is not carried over and is "" in
    ''' every clone.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore,
     BsonIgnore>
    Public Property ScriptSetValue As String = ""

    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property InputTypes As List(Of clsKeyValuePair)

        Get
            ' A new list is built on each call, pairing a display name with the enum value
            ' converted by CStr. inputSpinEditDec has text in InputTypeText but no entry here.
            Return New List(Of clsKeyValuePair) From
                {
                New clsKeyValuePair("TextBox", CStr(ActionSettingInputType.inputTextBox)),
                New clsKeyValuePair("Numeric Integer", CStr(ActionSettingInputType.inputSpinEditInt)),
                New clsKeyValuePair("Date", CStr(ActionSettingInputType.inputDateEdit)),
                New clsKeyValuePair("CheckBox", CStr(ActionSettingInputType.inputCheckBox)),
                New clsKeyValuePair("ComboBox", CStr(ActionSettingInputType.inputCombo)),
                New clsKeyValuePair("ListBox", CStr(ActionSettingInputType.inputListView)),
                New clsKeyValuePair("TreeView", CStr(ActionSettingInputType.inputTreeView)),
                New clsKeyValuePair("Assign To Field List", CStr(ActionSettingInputType.inputComboAssignTo)),
                New clsKeyValuePair("File Selector", CStr(ActionSettingInputType.inputFilePicker)),
                New clsKeyValuePair("Folder Selector", CStr(ActionSettingInputType.inputFolderPicker)),
                New clsKeyValuePair("Grid", CStr(ActionSettingInputType.inputGrid)),
                New clsKeyValuePair("Plain Text Editor", CStr(ActionSettingInputType.inputTextEdit)),
                New clsKeyValuePair("HTML Editor", CStr(ActionSettingInputType.inputHtmlEdit)),
                New clsKeyValuePair("SQL Editor", CStr(ActionSettingInputType.inputSQLEdit)),
                New clsKeyValuePair("JSON Editor", CStr(ActionSettingInputType.inputJsonEdit)),
                New clsKeyValuePair("Label", CStr(ActionSettingInputType.inputLabel)),
                New clsKeyValuePair("Button", CStr(ActionSettingInputType.inputButton)),
                New clsKeyValuePair("Hidden", CStr(ActionSettingInputType.inputHidden)),
                New clsKeyValuePair("Microsoft Graph Sign-In Button", CStr(ActionSettingInputType.inputOffice365SignIn)),
                New clsKeyValuePair("Google Sign-In Button", CStr(ActionSettingInputType.inputGoogleSignin)),
                New clsKeyValuePair("Xero Sign-In Button", CStr(ActionSettingInputType.inputXeroSignIn)),
                New clsKeyValuePair("Generic OAuth Sign-In Button", CStr(ActionSettingInputType.inputOAuth))
                }
        End Get
    End Property

    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property InputTypeText As String
        Get
            Dim sRet As String

            ' Most types get a fixed label; some add a suffix from MaxLength, ComboValues, the
            ' grid columns or MinMax. For example, a TextBox with MaxLength 50 gives "TextBox
            ' (50)". An unlisted type gives "", yet the flags below are still added.
            Select Case InputType
                Case ActionSettingInputType.inputCheckBox : sRet = "CheckBox"
                Case ActionSettingInputType.inputCombo : sRet = "ComboBox" & IIf(MaxLength > 0, $" ({MaxLength})", "").ToString
                Case ActionSettingInputType.inputDateEdit : sRet = "Date Edit"
                ' ComboValues separates entries with ChrW(27), shown as commas, so "a<27>b"
                ' becomes "File Selector (a,b)".
                Case ActionSettingInputType.inputFilePicker : sRet = "File Selector" & IIf(ComboValues.Length > 0, $" ({ComboValues.Replace(ChrW(27), ",")})", "").ToString
                Case ActionSettingInputType.inputFolderPicker : sRet = "Folder Selector" & IIf(MaxLength > 0, $" ({MaxLength})", "").ToString
                Case ActionSettingInputType.inputGrid : sRet = $"Grid Edit ({GridColumnsCommaSeparated})"
                Case ActionSettingInputType.inputHtmlEdit : sRet = "HTML Edit"
                Case ActionSettingInputType.inputJsonEdit : sRet = "JSON Edit"
                Case ActionSettingInputType.inputSpinEditDec : sRet = "Numeric Edit" & MinMax
                Case ActionSettingInputType.inputSpinEditInt : sRet = "Integer Edit" & MinMax
                Case ActionSettingInputType.inputSQLEdit : sRet = "SQL Edit"
                Case ActionSettingInputType.inputTextBox : sRet = "TextBox" & IIf(MaxLength > 0, $" ({MaxLength})", "").ToString
                Case ActionSettingInputType.inputTextEdit : sRet = "Text Edit" & IIf(MaxLength > 0, $" ({MaxLength})", "").ToString
                Case ActionSettingInputType.inputComboAssignTo : sRet = "Assign To ComboBox"
                Case ActionSettingInputType.inputLabel : sRet = "Label"
                Case ActionSettingInputType.inputButton : sRet = "Button"
                Case ActionSettingInputType.inputOffice365SignIn : sRet = "Microsoft Graph SignIn"
                Case ActionSettingInputType.inputOAuth : sRet = "Generic OAuth SignIn"
                Case ActionSettingInputType.inputXeroSignIn : sRet = "Xero SignIn"
                Case ActionSettingInputType.inputGoogleSignin : sRet = "Google SignIn"
                Case ActionSettingInputType.inputTreeView : sRet = "TreeView"
                Case ActionSettingInputType.inputListView : sRet = "ListBox"
                Case ActionSettingInputType.inputHidden : sRet = "Hidden"
                Case Else
                    sRet = ""
            End Select
            ' The flag order is fixed: password first, then required. A required TextBox with
            ' MaxLength 50 reads "TextBox (50) (Required)".
            If IsPassword Then sRet &= " (Password)"
            If IsRequired Then sRet &= " (Required)"
            Return sRet
        End Get
    End Property

    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property IsSignIn As Boolean
        Get
            Select Case InputType
                Case ActionSettingInputType.inputOAuth, ActionSettingInputType.inputOffice365SignIn, ActionSettingInputType.inputXeroSignIn, ActionSettingInputType.inputGoogleSignin
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property GridColumnsCommaSeparated As String
        Get
            ' GridColumns is parsed as a four-column table: Name, Type, Picker, Choices. Rows
            ' whose Picker text is "true", in any case, get a "%" prefix. Rows (Qty, picker true)
            ' and (Note) give "%Qty,Note". A non-grid setting gives "".
            If IsGrid Then
                Dim tbl As New clsTableData()
                tbl.FormatString = "Name|Type|Picker|Choices"
                tbl.TableString = GridColumns
                Dim sCol As String
                Dim sbRet As New StringBuilder

                For iRow As Integer = 0 To tbl.RowCount - 1
                    ' A comma goes in only before the second and later names, so there is no
                    ' leading or trailing separator.
                    If sbRet.Length > 0 Then sbRet.Append(",")
                    sCol = tbl.RowColString(iRow, "Name")
                    If tbl.RowColString(iRow, "Picker").ToLower = "true" Then sCol = $"%{sCol}"
                    sbRet.Append($"{sCol}")

                Next
                Return sbRet.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property IsGrid As Boolean
        Get
            If InputType = ActionSettingInputType.inputGrid Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property GridFormatString(Optional ForScript As Boolean = False) As String
        Get
            ' Rows are joined with "|", and each name is followed by ",Type" when Type is not
            ' empty. Rows (Qty, Number, true) and (Note, "", false) give "%Qty,Number|Note". With
            ' ForScript True, the "%" marker is left off: "Qty,Number|Note".
            If IsGrid Then
                Dim tbl As New clsTableData()
                tbl.FormatString = "Name|Type|Picker|Choices" 'Name of the column
                tbl.TableString = GridColumns
                Dim sCol As String
                Dim sbRet As New StringBuilder

                For iRow As Integer = 0 To tbl.RowCount - 1
                    If sbRet.Length > 0 Then sbRet.Append("|")
                    sCol = tbl.RowColString(iRow, "Name")
                    Dim bIsPicker = tbl.RowColString(iRow, "Picker").ToLower
                    If bIsPicker = "true" AndAlso Not ForScript Then sCol = $"%{sCol}"
                    sbRet.Append($"{sCol}")
                    If tbl.RowColString(iRow, "Type").Length > 0 Then
                        sbRet.Append($",")
                        ' Type is read by position here, not by name, so this line depends on the
                        ' column order in FormatString.
                        sbRet.Append($"{tbl.RowColString(iRow, 1)}") 'TYPE
                    End If
                Next
                Return sbRet.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' The stored table text behind GridColumnsCommaSeparated, GridFormatString and
    ''' GridColumnComboChoices. It is read only when IsGrid is True.
    ''' </summary>
    Public Property GridColumns As String = ""

    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property GridColumnComboChoices As List(Of String)
        Get
            ' Gives one "Name=Choices" entry per row, even when Choices is empty (for example
            ' "Qty="). A non-grid setting gives an empty list.
            If IsGrid Then
                Dim tbl As New clsTableData()
                tbl.FormatString = "Name|Type|Picker|Choices" 'Name of the column
                tbl.TableString = GridColumns
                Dim sColName As String
                Dim sComboChoices As String

                Dim lstRet As New List(Of String)

                For iRow As Integer = 0 To tbl.RowCount - 1
                    sColName = tbl.RowColString(iRow, "Name")
                    sComboChoices = tbl.RowColString(iRow, "Choices")
                    lstRet.Add($"{sColName}={sComboChoices}")
                Next
                Return lstRet
            Else
                Return New List(Of String)
            End If
        End Get
    End Property
    ''' <summary>
    ''' For file pickers, InputTypeText reads this as ChrW(27)-separated entries.
    ''' </summary>
    Public Property ComboValues As String = ""


    Public Property Value As String = ""


    Public Property Tag As String = ""


    Public Property DefaultValue As String = ""


    Public Property HelpText As String = ""

    Public Property OAuthSettings As clsActionOAuth


    <JsonIgnore,
     BsonIgnore>
    Public ReadOnly Property MinMax As String
        Get
            ' Both bounds must be nonzero, so a range such as 0 to 100 shows no suffix. For
            ' integer inputs, 1.0 and 99.0 show " (1-99)". Other types show the decimals as
            ' stored, such as " (0.5-2.5)".
            If MinNumeric <> 0 And MaxNumeric <> 0 Then
                If InputType = ActionSettingInputType.inputSpinEditInt Then
                    Return $" ({CInt(MinNumeric.ToString)}-{CInt(MaxNumeric.ToString)})"
                Else
                    Return $" ({MinNumeric}-{MaxNumeric})"
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clears the current value, the runtime flags and any OAuth token. Definition fields such as
    ''' Name, InputType, limits and DefaultValue are kept.
    ''' </summary>
    Public Sub ClearValue()
        Value = ""
        IsChanged = False
        IsChangedUI = False
        IsDisabled = False
        IsHidden = False
        If Me.OAuthSettings IsNot Nothing Then Me.OAuthSettings.Token = Nothing
    End Sub
    Public Function Clone() As clsActionCustomSetting
        Try
            ' The serialize-then-deserialize round trip gives a separate object graph, including
            ' OAuthSettings, so clearing the copy's token leaves the original untouched. Members
            ' marked JsonIgnore revert to their defaults.
            Dim x As clsActionCustomSetting = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionCustomSetting)(Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings))
            x.ClearValue
            Return x
        Catch ex As Exception
            ' Any failure in the round trip returns Nothing rather than throwing, so callers need
            ' to check the result.
            Return Nothing
        End Try
    End Function

End Class
