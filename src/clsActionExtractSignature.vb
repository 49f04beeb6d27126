' Stores the settings for an email-signature extraction action: FieldAssignments holds the
' field-to-target pairs and AssignJson names a target shown as "Assign Json To". ActionDescription
' parses the pairs into a marked-up summary, and ToString serializes the object to JSON.
Option Strict Off
Imports Newtonsoft.Json

Public Class clsActionExtractSignature
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String
	''' <summary>
	''' Records are separated by ChrW(27), and each record is a field, a tab, then the target name.
	''' </summary>
	Public Property FieldAssignments As String
       Public Property AssignJson As String
       Public Sub New()			'default constructor
           ClassName = "ExtractSignature"
           ClassDesc = "Extract Email Signature"
           ClassGroup = "General"
           FieldAssignments = ""
           AssignJson = ""
           _id = TGlobals.UniqueKey
       End Sub
       <Newtonsoft.Json.JsonIgnore>
       <LiteDB.BsonIgnore>
       Public ReadOnly Property ActionDescription() As String
           Get

               ' With no assignments desc stays empty, so only the AssignJson part is returned.
               Dim desc As String = ""

               If FieldAssignments.Length > 0 Then
                   Dim pairs As List(Of String) = FieldAssignments.Split(New Char() {ChrW(27)}).ToList
                   Dim sb As New System.Text.StringBuilder
                   For Each pair As String In pairs
                       If pair.Length > 0 Then
                           Dim p As Integer = pair.IndexOf(vbTab)
                           ' Records with no tab, or with the tab first (an empty field), are
                           ' skipped; for example, "Name" & vbTab & "nm" becomes "nm=Name".
                           If p > 0 Then
                               If sb.Length > 0 Then sb.Append(",")
                               sb.Append($"{pair.Substring(p + 1)}={pair.Substring(0, p)}")
                           End If
                       End If
                   Next
                   desc = TGlobals.MarkUp(sb.ToString, TGlobals.Theme.SyntaxColor.AssignToColor)
               End If

               desc += TGlobals.MarkUpAssignTo(AssignJson, "Assign Json To")

               Return desc
           End Get

       End Property

       Public Overrides Function ToString() As String
           Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
       End Function
   End Class
