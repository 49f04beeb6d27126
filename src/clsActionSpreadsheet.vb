' Holds the settings of an action that creates a spreadsheet from Data, and builds a readable
' summary of them. The summary joins three independent parts, each empty when its setting is
' unset: saving, cell assignments and the CSV target. CellAssignments and CellAssignTo start as
' empty lists, CellAssignments does not feed the summary, and ToString serializes all but the
' ignored members to JSON.
Imports System.Text
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionSpreadsheet
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String


    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String

    Public Property Data As String
    Public Property ExportFile As Boolean
    Public Property Format As String
    Public Property SaveToFolder As String
    Public Property SaveToName As String
    Public Property AssignTo As String
    Public Property AssignCSVTo As String
    Public Property AssignCSVUseFormatted As Boolean
    Public Property DeleteAfter As Boolean
    Public Property MakeUnique As Boolean
    Public Property Password As String

    Public Property CellAssignments As List(Of clsKeyValuePair)
    Public Property CellAssignTo As List(Of clsKeyValuePair)

    Public Sub New()
        ClassName = "Spreadsheet"
        ClassDesc = "Create Spreadsheet"
        ClassGroup = "Documents"
        Data = ""
        Format = "Excel"
        SaveToFolder = ""
        SaveToName = "Sheet1"
        AssignTo = ""
        AssignCSVTo = ""
        Password = ""
        _id = TGlobals.UniqueKey
        CellAssignments = New List(Of clsKeyValuePair)
        CellAssignTo = New List(Of clsKeyValuePair)
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String

        Get

            Dim AssignSaveTo = ""
            ' The whole save part, including name, format, the Delete After flag and AssignTo,
            ' appears only when SaveToFolder is non-empty.
            If SaveToFolder.Length > 0 Then
                AssignSaveTo = MarkUp(SaveToName, Theme.SyntaxColor.Param1) &
                               MarkUp("Save To", "") &
                               MarkUp(ExtensionMethods.AppendBackSlashIfMissing(SaveToFolder), Theme.SyntaxColor.Param2) &
                               MarkUp("As", "") &
                               MarkUp(Format, Theme.SyntaxColor.Param2)

                ' IIf evaluates both branches and returns Object, so ToString converts it; the
                ' Delete After text is kept only when DeleteAfter is true.
                AssignSaveTo &= IIf(DeleteAfter, MarkUp("(Delete After)", Theme.SyntaxColor.Param3), "").ToString & MarkUpAssignTo(AssignTo, "Assign Saved Path To")

            End If

            Dim AssignCell = ""
            ' The null check covers the list being set to Nothing after construction; an empty
            ' list adds nothing.
            If CellAssignTo IsNot Nothing AndAlso CellAssignTo.Count > 0 Then

                Dim sb As New StringBuilder()
                For Each cp In CellAssignTo
                    If sb.Length > 0 Then
                        sb.Append(",")
                    End If
                    'rolled the cell and range into the same assignment
                    'so no special handling needed
                    sb.Append($"{cp.Value}={cp.Name}")
                Next

                AssignCell = AssignCell & MarkUp("Then Assign", "") &
                            MarkUp(sb.ToString(), Theme.SyntaxColor.AssignToColor)

            End If

            Dim AssignCsv = ""
            ' The CSV target appears only when AssignCSVTo is neither Nothing nor empty.
            If Not String.IsNullOrEmpty(AssignCSVTo) Then
                AssignCsv &= MarkUpAssignTo(AssignCSVTo, "Assign CSV Data To")
            End If

            Return AssignSaveTo & AssignCell & AssignCsv

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
