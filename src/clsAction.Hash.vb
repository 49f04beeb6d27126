' Stores the settings of a hash step: the value to hash, the hash type, an optional MAC with its
' algorithm and key, the output encoding and the variable that receives the result.
' ActionDescription summarises these settings as marked-up text, and ToString serializes them to
' JSON.
Option Explicit On
Option Strict On
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LiteDB

Public Class clsActionHash


#Region "Class Props"
  Public Property _id As String
  Public Property ClassName As String = "Hash"
  Public Property ClassDesc As String = "Create Hash"

  <JsonIgnore>
  <BsonIgnore>
  Public Property ClassGroup As String = "General"

  ''' <summary>
  ''' By default the step produces a sha256 hash encoded as Base64, with MAC turned off.
  ''' </summary>
  Public Property HashType As String = "sha256"
  Public Property Value As String = ""

  Public Property EncodeTo As String = "Base64"
  Public Property Mac As Boolean
  Public Property MacAlgorithm As String = "hmac"
  Public Property MacKeyString As String = ""
  Public Property MacKeyStringEncoding As String = "Base64"

  Public Property AssignTo As String = ""

#End Region

  Public Sub New()
    Me._id = ThinkAutomationCoreClasses.TGlobals.UniqueKey
  End Sub

#Region "Self-Describing Properties"


  <JsonIgnore>
  <BsonIgnore>
  Public ReadOnly Property ActionDescription As String
    Get
      Dim strDescription As String = ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.Value, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1) + ThinkAutomationCoreClasses.TGlobals.MarkUp("Using", "", False) + ThinkAutomationCoreClasses.TGlobals.MarkUpUnQuoted(Me.HashType, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)
      ' MacKeyString and MacKeyStringEncoding never appear in the description. Only the MAC
      ' algorithm name is shown, in parentheses.
      If Me.Mac Then strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp($"({Me.MacAlgorithm})", "", False)

      ' Clearing EncodeTo removes the "Encode To" part entirely.
      If Me.EncodeTo.Length > 0 Then strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp("Encode To", "", False) + ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.EncodeTo, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)

      strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")

      Return strDescription
    End Get
  End Property
#End Region

  Public Overrides Function ToString() As String
    Return JsonConvert.SerializeObject(Me, ThinkAutomationCoreClasses.TGlobals.JsonSettings)
  End Function

End Class
