' Holds the settings of an action that parses one CSV line and maps its columns to names, and
' builds a readable summary of those settings. The constructor fills each setting with a default
' and a new key, ActionDescription reads CSVLine and ColumnAssignments, and ToString serializes
' the object to JSON.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionCSVParse
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String

    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String

    Public Property CSVLine As String
    Public Property ColumnAssignments As String


    Public Sub New()

        ClassName = "CSVParse"
        ClassDesc = "Parse CSV Line"
        ClassGroup = "CSV"
        CSVLine = ""
        ColumnAssignments = ""
        _id = TGlobals.UniqueKey
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String

        Get
            Dim s As String

            s = MarkUp(CSVLine, Theme.SyntaxColor.Param1)

            If ColumnAssignments.Length > 0 Then
                s &= MarkUp("Set", "")
                ' Entries are separated by character 27, and each holds a column part, a tab, then
                ' a name; empty entries from doubled or trailing separators are skipped below.
                Dim lst As List(Of String) = ColumnAssignments.Split(Chr(27)).ToList()

                Dim sb As New System.Text.StringBuilder()
                For Each a In lst
                    If a.Length > 0 Then

                        Dim idx As Int32 = a.IndexOf(vbTab)
                        ' idx > 0 needs a tab that is not the first character, so entries with no
                        ' tab or an empty column part are dropped; "3" & vbTab & "Total" gives
                        ' Total=Col3.
                        If idx > 0 Then
                            If sb.Length > 0 Then
                                sb.Append(",")
                            End If
                            sb.Append($"{a.Substring(idx + 1)}=Col{a.Substring(0, idx)}")
                        End If
                    End If
                Next
                s &= MarkUp(sb.ToString(), Theme.SyntaxColor.AssignToColor)
            End If


            Return s

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
