' Holds the settings of an FTP or SFTP download step: connection details, a remote folder and file
' mask or a pair of sync folders, post-download options and a variable name that receives results.
' The properties are stored both as JSON, via ToString, and in LiteDB. Members marked JsonIgnore
' and BsonIgnore are computed or fixed and stay out of both. ActionDescription builds a marked-up
' one-line summary from the current property values, and the two indexed properties turn numeric
' failure codes into readable messages.
Option Explicit On
Option Strict On
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LiteDB
Imports Chilkat

Public Class clsActionFTPDownload


#Region "Class Props"
  Public Property _id As String
  ''' <summary>
  ''' ClassName and ClassDesc have initializers but are still serialized, so a stored value can
  ''' replace these defaults.
  ''' </summary>
  Public Property ClassName As String = "FTPDownload"
  Public Property ClassDesc As String = "FTP Download"

  <JsonIgnore>
  <BsonIgnore>
  Public Property ClassGroup As String = "Web"

  Public Property SFTP As Boolean

  Public Property HostName As String = ""
  ''' <summary>
  ''' The default port 21 is not changed when SFTP is switched on, because nothing in this class
  ''' adjusts it.
  ''' </summary>
  Public Property HostPort As Integer = 21

  Public Property UserName As String = ""
  Public Property Password As String = ""


  Public Property RemoteDir As String = ""
  Public Property DownloadMask As String = ""
  Public Property SaveTo As String = ""
  Public Property AssignTo As String = ""

  Public Property WaitForCompletion As Boolean
  Public Property Passive As Boolean = True
  Public Property SecureMode As Integer
  Public Property ShowProgress As Boolean
  Public Property DeleteAfter As Boolean

  Public Property Sync As Boolean
  Public Property SyncDirectory As String = ""
  Public Property SyncSubDirectories As Boolean = True
  Public Property SyncMustMatch As String = "*.*"

#End Region

  ''' <summary>
  ''' Each new instance gets its own key from TGlobals.UniqueKey.
  ''' </summary>
  Public Sub New()
    Me._id = ThinkAutomationCoreClasses.TGlobals.UniqueKey
  End Sub

#Region "Self-Describing Properties"


  <JsonIgnore>
  <BsonIgnore>
  Public ReadOnly Property ActionDescription As String
    Get
      ' On Error Resume Next lets a failing step be skipped, so the getter still returns whatever
      ' text was built up to that point.
      On Error Resume Next
      Dim strDescription As String = ""

      If SFTP Then strDescription = ThinkAutomationCoreClasses.TGlobals.MarkUp("SFTP", "", False)
      ' The sync form is used only when Sync is on and SyncDirectory is non-empty. If Sync is on
      ' but no folder is set, the description falls back to the mask form below.
      If Sync And SyncDirectory.Length > 0 Then
        strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.RemoteDir, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1) + ThinkAutomationCoreClasses.TGlobals.MarkUp("Sync Local Folder", "", False) + ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.SyncDirectory, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1)

        ' Because SyncMustMatch defaults to "*.*", the filter is shown unless it has been cleared.
        If Me.SyncMustMatch.Length > 0 Then strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp($"({Me.SyncMustMatch})", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
        If Me.SyncSubDirectories Then strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp("(Incl Sub Folders)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)

      Else
        strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp($"{Me.RemoteDir}{Me.DownloadMask}", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1) + ThinkAutomationCoreClasses.TGlobals.MarkUp("To", "", False) + ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.SaveTo, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)

      End If
      ' Delete After is listed only when DeleteAfter is set and Sync is off. IIf returns Object,
      ' so ToString is needed under Option Strict. IIf also evaluates both branches, so the Delete
      ' After markup is built even when it is not shown.
      strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUp("From", "", False) + ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.HostName, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1) + IIf(Me.DeleteAfter And Not Sync, ThinkAutomationCoreClasses.TGlobals.MarkUp("(Delete After)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3), "").ToString

      strDescription += ThinkAutomationCoreClasses.TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")

      Return strDescription
    End Get
  End Property

#End Region

#Region "RetVals"
  <JsonIgnore>
  <BsonIgnore>
  Default Public ReadOnly Property ConnectFailReason(Code As Integer) As String
    Get
      On Error Resume Next
      Select Case Code
        Case 1
          Return "No Host Name"
        Case 2
          Return "DNS Lookup Failed"
        Case 3
          Return "DNS Timeout"
        Case 4
          Return "Aborted By Application"
        Case 5
          Return "Internal Failure"
        Case 6
          Return "Connect Timeout"
        Case 7
          Return "Connect Rejected"
        Case 100 To 105
          Return "SSL Handshake Error"
        Case 200
          Return "Connected, but failed to receive greeting from FTP server"
        Case 201
          Return "Failed to do AUTH TLS or AUTH SSL"
        Case 300
          Return "asynch op in progress"
        Case 301
          Return "Login failed"
        Case Else
          Return "Error code " & Code.ToString
      End Select
    End Get
  End Property

  ''' <summary>
  ''' This uses the same lookup scheme for SFTP authentication failures but without On Error Resume
  ''' Next. An unlisted code such as 0 yields "Error code 0".
  ''' </summary>
  Public ReadOnly Property SFtpAuthFailReason(Code As Integer) As String
    Get
      Select Case Code
        Case 1
          Return "Transport failure"
        Case 2
          Return "Invalid key for public key authentication"
        Case 3
          Return "No matching authentication methods available"
        Case 4
          Return "SSH authentication protocol error - an unexpected Or invalid message was received"
        Case 5
          Return "Incorrect password"
        Case 6
          Return "Already authenticated"
        Case 7
          Return "Password change request. The server request the password to be changed"
        Case Else
          Return "Error code " & Code.ToString
      End Select
    End Get
  End Property


#End Region

  ''' <summary>
  ''' Produces the JSON form using the shared TGlobals.JsonSettings, so ignored members such as
  ''' ActionDescription are absent.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return JsonConvert.SerializeObject(Me, ThinkAutomationCoreClasses.TGlobals.JsonSettings)
  End Function


End Class
