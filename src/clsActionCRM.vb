' Two CRM actions, a get and an update, each turn their settings into a one-line marked-up
' description and serialize themselves to JSON through ToString. Both inherit Host, CRMEntityName
' and the other shared members from clsCRMAction, and set ClassName and ClassDesc in their
' constructors. Field lists are kept in one string: entries are separated by character 27, and
' each entry holds two parts split at its first tab.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports System.Text

Public Class clsActionCRMGet
    Inherits clsCRMAction

    Public Sub New()
        Me.ClassName = "CRMGet"
        Me.ClassDesc = "Get CRM Entity"
    End Sub

    ''' <summary>
    ''' Provides a summary of the action
    ''' </summary>
    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' On Error Resume Next lets a failing step be skipped, so the getter still returns
            ' whatever description it has built so far.
            On Error Resume Next
            Dim sRet As String = TGlobals.MarkUp(Me.Host, TGlobals.Theme.SyntaxColor.Param1)
            sRet &= TGlobals.MarkUp(Me.CRMEntityName, TGlobals.Theme.SyntaxColor.Param2)

            'handle fields
            If Me.ConditionLines.Count > 0 Then
                Dim oLine As clsCRMConditionLine
                Dim sWhere As String = ""
                For Each oLine In Me.ConditionLines

                    ' AND goes only between conditions, not before the first one. WHERE is put in
                    ' front once, and only if at least one condition was written.
                    If sWhere.Length > 0 Then sWhere &= TGlobals.MarkUp("AND")

                    sWhere &= TGlobals.MarkUp(oLine.Field.TrimToBacket(), TGlobals.Theme.SyntaxColor.IfBlock)
                    sWhere &= TGlobals.MarkUp(oLine.SelectedOperator, TGlobals.Theme.SyntaxColor.IfOperator)
                    sWhere &= TGlobals.MarkUp(oLine.FieldValue, TGlobals.Theme.SyntaxColor.IfVar)
                Next
                If sWhere.Length > 0 Then sWhere = TGlobals.MarkUp("WHERE") & sWhere
                sRet &= sWhere
            End If
            If Me.Assignments.Length > 0 Then

                sRet &= TGlobals.MarkUp("SET")
                ' Entries are marked up one by one with no separator between them. An entry is
                ' skipped when it is empty, has no tab, or starts with the tab (iPos 0). The part
                ' after the tab is shown on the left: "Name<tab>Var1" gives Var1=Name, with
                ' TrimToBacket applied to Var1.
                Dim aFields As List(Of String) = Me.Assignments.Split(ChrW(27)).ToList

                For Each sField As String In aFields
                    If sField.Length > 0 Then
                        Dim iPos As Integer = sField.IndexOf(vbTab)
                        If iPos > 0 Then
                            Dim sAdd As String = String.Format("{0}={1}", sField.Substring(iPos + 1).TrimToBacket(), sField.Substring(0, iPos))
                            sRet &= TGlobals.MarkUp(sAdd, TGlobals.Theme.SyntaxColor.AssignToColor)
                        End If
                    End If
                Next
            End If

            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' ActionDescription carries JsonIgnore, so it never appears in this JSON.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class

Public Class clsActionCRMUpdate
    Inherits clsCRMAction

    Public Property UpdateEntityFields As String = ""
    Public Property AssignIDTo As String = ""
    Public Property ActionType As String = "Create New Entity"
    Public Property UpdateID As String = ""

    Public Sub New()
        Me.ClassName = "CRMUpdate"
        Me.ClassDesc = "Update CRM Entity"
    End Sub

    ''' <summary>
    ''' Provides a summary of the action
    ''' </summary>
    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            Dim sRet As String = TGlobals.MarkUp(Me.Host, TGlobals.Theme.SyntaxColor.Param1)
            sRet &= TGlobals.MarkUp(Me.CRMEntityName, TGlobals.Theme.SyntaxColor.Param2)
            sRet &= TGlobals.MarkUp(Me.ActionType, TGlobals.Theme.SyntaxColor.Param1)
            If Me.UpdateEntityFields.Length > 0 Then


                ' Unlike the get action, the part before the tab goes on the left, and all entries
                ' are joined by commas into one SET markup. For example, "Name<tab>Var1" and
                ' "City<tab>Var2" give Name=Var1,City=Var2, with TrimToBacket applied to the left
                ' side. SET is written only if at least one entry has its tab past position 0.
                Dim aFields As List(Of String) = Me.UpdateEntityFields.Split(ChrW(27)).ToList

                Dim sText As StringBuilder = New StringBuilder

                For Each sField As String In aFields
                    If sField.Length > 0 Then
                        Dim iPos As Integer = sField.IndexOf(vbTab)
                        If iPos > 0 Then
                            If sText.Length > 0 Then
                                sText.Append(",")
                            End If
                            sText.Append(String.Format("{0}={1}", sField.Substring(0, iPos).TrimToBacket(), sField.Substring(iPos + 1)))
                        End If
                    End If
                Next

                If sText.Length > 0 Then
                    sRet &= TGlobals.MarkUp("SET")
                    sRet &= TGlobals.MarkUp(sText.ToString(), TGlobals.Theme.SyntaxColor.AssignToColor)
                End If

            End If

            ' Any ActionType other than the default text "Create New Entity" adds WHERE ID =
            ' UpdateID to the description.
            If Me.ActionType <> "Create New Entity" Then
                sRet &= TGlobals.MarkUp("WHERE")
                sRet &= TGlobals.MarkUp("ID", TGlobals.Theme.SyntaxColor.AssignToColor)
                sRet &= TGlobals.MarkUp("=")
                sRet &= TGlobals.MarkUp(Me.UpdateID)
            End If

            ' The target held in AssignIDTo is added last, through MarkUpAssignTo, under the label
            ' Assign To.
            sRet &= TGlobals.MarkUpAssignTo(Me.AssignIDTo, "Assign To")

            Return sRet
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
