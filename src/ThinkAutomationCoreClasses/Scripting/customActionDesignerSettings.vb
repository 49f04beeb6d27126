Imports ThinkAutomationCoreClasses.ThinkAutomation
Namespace Global.ThinkAutomationCoreClasses.Scripting
    ''' <summary>
    ''' Script-facing wrapper around one custom action's settings. Every member catches its own
    ''' exceptions and returns "", 0, False or does nothing, so a script never sees an error from
    ''' here.
    ''' </summary>
    Public Class customActionDesignerSettings
        Private ReadOnly ThisAction As clsActionCustom

        Public Sub New(ForAction As clsActionCustom)
            ThisAction = ForAction
        End Sub

        ''' <summary>
        ''' OBSOLETE - Please use MessageBoxWarning in final release!
        ''' </summary>
        Public Property MessageBoxMessage As String = ""

        ''' <summary>
        ''' Shows warning messagebox with specified message and lets user continue. You can just plain text (simply call MessageBoxWarning = "Some message") or follow with HTML formatting tags like <BR/>
        ''' </summary>
        Public Property MessageBoxWarning As String = ""

        ''' <summary>
        ''' Shows error messagebox with specified message and lets user continue. You can just plain text (simply call MessageBoxError = "Some message") or follow with HTML formatting tags like <BR/>
        ''' </summary>
        Public Property MessageBoxError As String = ""

        ''' <summary>
        ''' Creates table data string for key value pairs. You specify collection of strings formatted 'Item|Id'. Call this function
        ''' in the script to set the values simply like: MyActionCombobox.DefaultValue = GridColumnValues(New List(Of String)(New String() {"Yes|Y", "No|N"}))
        ''' </summary>
        Function KeyValuePairs(Items As List(Of String), Optional SelectedId As String = "") As String
            ' Rows are added in input order. An id already used skips the later item, so the first
            ' item with that id wins. Example: {"Yes|Y", "No|N", "Nope|N"} with SelectedId "N"
            ' gives rows (Yes, Y) and (No, <Selected/>N).
            Try
                If Items Is Nothing Then Return ""
                If Items.Count = 0 Then Return ""
                Dim tbl = New clsTableData("", "") With {
                    .FormatString = "Item|Id"
                    }
                ' Only increases when a row is written, so skipped or blank items leave no gaps in
                ' the row numbers.
                Dim r As Integer
                Dim IDentries As New List(Of String)
                For Each strItem As String In Items
                    strItem = strItem.TrimBlanks
                    If strItem.Length > 0 Then
                        Dim ipos = strItem.IndexOf("|")

                        Dim itemName As String
                        Dim itemId As String
                        ' The test is ipos > 0, not >= 0. A line starting with "|" is not split,
                        ' and the whole text, pipe included, becomes both name and id.
                        If ipos > 0 Then
                            itemName = strItem.Substring(0, ipos).Trim
                            itemId = strItem.Substring(ipos + 1).Trim
                        Else
                            itemName = strItem
                            itemId = strItem
                        End If

                        If itemName.Length > 0 Then
                            If Not IDentries.Contains(itemId) Then
                                tbl.RowColString(r, 0) = itemName
                                If itemId = SelectedId Then
                                    ' The selection marker goes into the Id column in front of the
                                    ' id. Any reader of this table must strip it before comparing
                                    ' ids.
                                    tbl.RowColString(r, 1) = $"<Selected/>{itemId}"
                                Else
                                    tbl.RowColString(r, 1) = itemId
                                End If
                                r = r + 1
                                IDentries.Add(itemId)
                            End If
                        End If
                    End If
                Next
                Return tbl.TableString
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Creates table data string for key value pairs with an additional 2nd level data. You specify collection of strings formatted 'Item|Id' or just 'Item' to lock the 1st level data and fill these values on script runtime.
        ''' Item text becomes Item|Item automatically. Call this function
        ''' in the script to set the values simply like: MyActionCombobox.DefaultValue = GridColumnValues(New List(Of String)(New String() {"Yes|Y", "No|N"}))
        ''' </summary>
        Function KeyValuePairsWithParent(Items As List(Of String), Optional SelectedId As String = "") As String
            Try
                If Items Is Nothing Then Return ""
                If Items.Count = 0 Then Return ""
                Dim tbl = New clsTableData("", "") With {
                    .FormatString = "Item|Id|ParentId"
                    }
                Dim r As Integer
                Dim itemName As String = ""
                Dim itemId As String = ""
                Dim itemParentId As String = ""

                Dim IDentries As New List(Of String)
                For Each strItem As String In Items
                    strItem = strItem.TrimBlanks
                    If strItem.Length > 0 Then
                        ' Parts past the third are ignored. One part means the name is also used
                        ' as the id, with an empty parent.
                        Dim Parts = strItem.SplitToList("|", False)
                        Select Case Parts.Count

                            Case > 2
                                itemName = Parts(0)
                                itemId = Parts(1)
                                itemParentId = Parts(2)
                            Case 2
                                itemName = Parts(0)
                                itemId = Parts(1)
                                itemParentId = ""
                            Case 1
                                itemName = Parts(0)
                                itemId = itemName
                                itemParentId = ""
                        End Select

                        If itemName.Length > 0 Then
                            ' Duplicates are checked on the id only, as in KeyValuePairs. The same
                            ' id under different parents keeps only the first row.
                            If Not IDentries.Contains(itemId) Then
                                tbl.RowColString(r, 0) = itemName
                                If itemId = SelectedId Then
                                    tbl.RowColString(r, 1) = $"<Selected/>{itemId}"
                                Else
                                    tbl.RowColString(r, 1) = itemId
                                End If
                                tbl.RowColString(r, 2) = itemParentId
                                r = r + 1
                                IDentries.Add(itemId)
                            End If
                        End If
                    End If
                Next
                Return tbl.TableString
            Catch
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Creates table data string for specific grid column with editable or locked data. Call this function
        ''' in the script to set the values simply like: MyActionGridColumn.Choices.DefaultValue = GridColumnValues("Column1", True, New List(Of String)(New String() {"Option 1", "Option 2"}))
        ''' </summary>
        Function GridColumnValues(ColumnName As String, IsEditable As Boolean, Values As List(Of String)) As String
            Try
                ' An empty column name returns "". A Nothing Values list or a Nothing element
                ' throws, and the whole result becomes "" instead of a partial list.
                If String.IsNullOrEmpty(ColumnName) Then Return ""
                Dim Item As New Chilkat.JsonObject
                Item.AddStringAt(-1, "ColumnName", ColumnName)
                Item.AddBoolAt(-1, "IsEditable", IsEditable)
                Item.AddArrayAt(-1, "Values")
                Dim vals As Chilkat.JsonArray = Item.ArrayOf("Values")
                ' Empty strings are dropped. The output is one JSON object with ColumnName,
                ' IsEditable and a Values string array.
                For Each v In Values
                    If v.Length > 0 Then
                        vals.AddStringAt(-1, v)
                    End If
                Next

                Return Item.Emit
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the string value (for example from combobox or text). Use this value control for other types:<BR/>
        ''' Checkbox: "True" or "False" <BR/>
        ''' Number: "45" <BR/>
        ''' </summary>
        Function GetValue(SettingName As String) As String
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    ' A value set by SetValue takes precedence until it is applied, so a later
                    ' GetValue in the same script already sees it.
                    If Setting.IsChanged Then
                        Return Setting.ScriptSetValue
                    Else
                        Return Setting.Value
                    End If
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets count of rows for grid
        ''' </summary>
        Function GetGridRows(SettingName As String) As Integer
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    If Setting.IsGrid Then
                        ' Parses the current value, including a pending script value, using the
                        ' format made from the setting's GridColumns. A non-grid setting reports 0
                        ' rows.
                        Dim Table = New clsTableData("", "") With {
                                    .FormatString = Setting.GridFormatString(True),
                                    .TableString = GetValue(SettingName)
                                    }
                        Return Table.RowCount
                    Else
                        Return 0
                    End If

                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Gets value for grid 
        ''' </summary>
        Function GetGridRowColumnValue(SettingName As String, Row As Integer, Column As Integer) As String
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing AndAlso Setting.IsGrid Then
                    Dim Table = New clsTableData("", "") With {
                                .FormatString = Setting.GridFormatString(True),
                                .TableString = GetValue(SettingName)
                                }
                    ' An unknown setting or a non-grid setting returns "".
                    Return Table.RowColString(Row, Column)
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets string display name so you can simply find a setting by it's visible name. Get a specific value by Name by GetValue(), GetChoices(), GetGridColumns()...
        ''' </summary>
        Function GetDisplayName(SettingName As String) As String
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    Return Setting.Tag
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Set a new value to the setting. This will be applied upon returning the values from the script!<BR/>
        ''' For comboboxes you can specify Id to set a SelectedId or except "Item|Id" format to define a new list with selection id.
        ''' </summary>
        Sub SetValue(SettingName As String, Value As String)
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    ' Nothing is stored as "". The pending value and the changed flag are only set
                    ' when the value differs from the stored Value; setting it back clears the flag.
                    If Value Is Nothing Then
                        Value = ""
                    End If
                    If Setting.Value <> Value Then
                        Setting.ScriptSetValue = Value
                        Setting.IsChanged = True
                    Else
                        Setting.IsChanged = False
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' OBOSELTE, use SetValue instead
        ''' </summary>
        Sub SetDefaultValue(SettingName As String, DefaultValue As String)
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    If DefaultValue Is Nothing Then
                        DefaultValue = ""
                    End If
                    ' Writes DefaultValue directly and sets no change flag, unlike SetValue.
                    If Setting.DefaultValue <> DefaultValue Then
                        Setting.DefaultValue = DefaultValue
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Sets default value for specific grid column choices. Call this function
        ''' in the script to set the values simply like: MyActionGridSetting.GridColumns.ChoicesDefaultValue("Column1", False, New List(Of String)(New String() "Option 1", "Option 2")))
        ''' </summary>
        Sub SetDefaultGridColumnChoices(GridSettingName As String, ColumnName As String, IsEditable As Boolean, Choices As List(Of String))
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(GridSettingName)
                If Setting IsNot Nothing AndAlso Setting.InputType = ActionSettingInputType.inputGrid Then
                    ' A Nothing Choices list makes String.Join throw, and the catch then leaves
                    ' the setting untouched.
                    Dim choiceString As String = String.Join("|", Choices)
                    ' Set first pipe to indicate it must be read only
                    If Not IsEditable Then choiceString = $"|{choiceString}"

                    ' GridColumns is read with a fixed four-column layout,
                    ' Name|Type|Picker|Choices. Only the Choices cell of the matched column is
                    ' replaced.
                    Dim Table = New clsTableData("", "") With {
                                .FormatString = "Name|Type|Picker|Choices",
                                .TableString = Setting.GridColumns
                                }

                    For r = 0 To Table.RowCount - 1
                        ' Column names match trimmed and case-insensitively, and only the first
                        ' match is changed. With no match the table is written back with the same
                        ' contents.
                        If Table.RowColString(r, "Name").Trim.ToLower = ColumnName.Trim.ToLower Then
                            Table.RowColString(r, "Choices") = choiceString
                            Exit For
                        End If
                    Next
                    Setting.GridColumns = Table.TableString
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Sets default choices for combobox. Call this function
        ''' in the script to set the values simply like: MyActionCombobox.DefaultChoices = GridColumnValues(New List(Of String)(New String() {"Yes|Y", "No|N"}))
        ''' </summary>
        Sub SetDefaultComboBoxChoices(ComboboxSettingName As String, Choices As List(Of String))
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(ComboboxSettingName)
                If Setting IsNot Nothing AndAlso Setting.InputType = ActionSettingInputType.inputCombo Then
                    ' Choices are built with no SelectedId, so no item gets the selection marker.
                    ' A Nothing or empty list sets ComboValues to "".
                    Setting.ComboValues = KeyValuePairs(Choices)
                End If
            Catch
            End Try
        End Sub


        ''' <summary>
        ''' Is setting enabled?
        ''' </summary>
        Function IsEnabled(SettingName As String) As Boolean
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    Return Not Setting.IsDisabled
                Else
                    ' Nothing for a Boolean is False, so an unknown setting reports not enabled,
                    ' the same as a disabled one.
                    Return Nothing
                End If
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Is setting visible?
        ''' </summary>
        Function IsVisible(SettingName As String) As Boolean
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                If Setting IsNot Nothing Then
                    Return Not Setting.IsHidden
                Else
                    ' Nothing for a Boolean is False, so an unknown setting reports not visible,
                    ' the same as a hidden one.
                    Return Nothing
                End If
            Catch
                Return False
            End Try
        End Function

        Sub Enable(SettingName As String)
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                ' IsChangedUI is only raised when the state actually flips. Enabling an already
                ' enabled setting leaves the flag as it was.
                If Setting IsNot Nothing AndAlso Setting.IsDisabled Then
                    Setting.IsDisabled = False
                    Setting.IsChangedUI = True
                End If
            Catch
            End Try
        End Sub

        Sub Disable(SettingName As String)
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                ' The flag is raised only on a real transition from enabled to disabled.
                If Setting IsNot Nothing AndAlso Not Setting.IsDisabled Then
                    Setting.IsDisabled = True
                    Setting.IsChangedUI = True
                End If
            Catch
            End Try
        End Sub

        Sub UnHide(SettingName As String)
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                ' The flag is raised only on a real transition from hidden to visible.
                If Setting IsNot Nothing AndAlso Setting.IsHidden Then
                    Setting.IsHidden = False
                    Setting.IsChangedUI = True
                End If
            Catch
            End Try
        End Sub

        Sub Hide(SettingName As String)
            Try
                Dim Setting As clsActionCustomSetting = GetSetting(SettingName)
                ' The flag is raised only on a real transition from visible to hidden.
                If Setting IsNot Nothing AndAlso Not Setting.IsHidden Then
                    Setting.IsHidden = True
                    Setting.IsChangedUI = True
                End If
            Catch
            End Try
        End Sub


        Private Function GetSetting(Name As String) As clsActionCustomSetting
            Try
                If Not String.IsNullOrEmpty(Name) Then
                    ' The lookup key has the TGlobals enclosing markers removed, then is trimmed
                    ' and lower-cased. The stored name is lower-cased but not trimmed, so a stored
                    ' name with spaces around it never matches.
                    Name = Name.RemoveEnclosings(TGlobals.ReplaceEncloseStart, TGlobals.ReplaceEncloseEnd).Trim.ToLower
                    ' The first setting whose name matches wins. A null or empty name, or no
                    ' match, returns Nothing, and every caller treats that as "not found".
                    For Each Setting In ThisAction.Settings
                        If Setting.Name.ToLower = Name Then
                            Return Setting
                        End If
                    Next
                    Return Nothing
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
