' Stores the settings for a JSON update action: the source JSON, the paths to set, the paths to
' remove and the AssignTo target. ActionDescription shows a shortened JSON from JsonCompressed,
' then short lists of the set and remove paths. ToString serializes the object to JSON.
Option Strict Off
Imports System.IO
Imports Newtonsoft.Json

Public Class clsActionJSONUpdate
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String

	Public Property JSON As String
       ''' <summary>
       ''' Holds a table read by clsTableData with the columns Path, Value and Type.
       ''' </summary>
       Public Property SetPaths As String
       ''' <summary>
       ''' Holds paths separated by ChrW(27).
       ''' </summary>
       Public Property RemovePaths As String
       Public Property AssignTo As String
       Public Property AssignCompressed As Boolean
       Public Sub New()			'default constructor
           ClassName = "JSONUpdate"
           ClassDesc = "Update JSON"
           ClassGroup = "Json"
           JSON = ""
           SetPaths = ""
           RemovePaths = ""
           AssignTo = ""
           _id = TGlobals.UniqueKey
       End Sub
       ''' <summary>
       ''' An empty JSON gives ""; text starting with "%" is returned unchanged; text under 2000
       ''' characters is parsed and emitted compact, falling back to the original if it doesn't
       ''' load; longer text is only trimmed, and any exception returns the original.
       ''' </summary>
       Private ReadOnly Property JsonCompressed() As String
           Get
               Try
                   If Not String.IsNullOrEmpty(JSON) Then
                       If Not JSON.StartsWith("%") Then
                           If JSON.Length < 2000 Then
                               Dim jsonObj As Chilkat.JsonObject = New Chilkat.JsonObject
                               If jsonObj.Load(JSON.TrimBlanks) Then
                                   jsonObj.EmitCompact = True
                                   Return jsonObj.Emit
                               Else
                                   Return JSON
                               End If
                           Else
                               Return JSON.TrimBlanks
                           End If
                       Else
                           Return JSON
                       End If
                   Else
                       Return ""
                   End If
               Catch
                   Return JSON
               End Try
           End Get
       End Property
       <Newtonsoft.Json.JsonIgnore>
       <LiteDB.BsonIgnore>
       Public ReadOnly Property ActionDescription() As String
           Get
               Dim desc As String = TGlobals.MarkUp(JsonCompressed, TGlobals.Theme.SyntaxColor.Param1)
               Dim sb As New System.Text.StringBuilder
               If SetPaths.Length > 0 Then
                   desc &= TGlobals.MarkUp("Set")
                   Dim t As New clsTableData("", "")
                   t.FormatString = "Path|Value|Type"
                   t.TableString = SetPaths
                   ' Up to 5 rows are listed as path=value, and rows with an empty path are
                   ' skipped; 6 or more give a count such as "7 paths", which counts every row.
                   If t.RowCount < 6 Then
                       For r As Integer = 0 To t.RowCount - 1
                           If t.RowColString(r, 0).Length > 0 Then
                               If sb.Length > 0 Then sb.Append(",")
                               sb.Append($"{t.RowColString(r, 0)}={t.RowColString(r, 1)}")
                           End If
                       Next
                   Else
                       sb.Append($"{t.RowCount} paths")
                   End If
                   desc &= TGlobals.MarkUp(sb.ToString, TGlobals.Theme.SyntaxColor.Param2)
               End If
               If RemovePaths.Length > 0 Then
                   desc &= TGlobals.MarkUp("Remove")
                   Dim [rem] As List(Of String) = RemovePaths.Split(ChrW(27)).ToList
                   ' The builder is shared with the Set section, so it is cleared to avoid
                   ' repeating that list.
                   sb.Clear()
                   ' The count includes empty entries: "a", ChrW(27), "b", ChrW(27) splits into 3
                   ' entries and lists as "a,b".
                   If [rem].Count < 6 Then
                       For Each r As String In [rem]
                           If r.Length > 0 Then
                               If sb.Length > 0 Then sb.Append(",")
                               sb.Append(r)
                           End If
                       Next
                   Else
                       sb.Append($"{[rem].Count} paths")
                   End If
                   desc &= TGlobals.MarkUp(sb.ToString, TGlobals.Theme.SyntaxColor.Param2)
               End If
               desc += TGlobals.MarkUpAssignTo(AssignTo)

               Return desc
           End Get

       End Property

       Public Overrides Function ToString() As String
           Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
       End Function
   End Class
