' A call-automation action stores which automation to run, the data and attachment files to pass,
' where to put the return value, and whether to wait or run on a schedule. ActionDescription
' renders these settings as marked-up text, and LogDescription builds a plain log sentence. Both
' rely on ScheduleEnabled and HasAttachments, which return False when Scheduled or WithAttachments
' is Nothing. The computed properties carry JsonIgnore and BsonIgnore, so the JSON from ToString
' and the LiteDB storage hold only the settings.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
''' <summary>
''' Allows calling of other Automations
''' </summary>
''' <remarks></remarks>
Public Class clsActionCallAutomation
    Public Property _id As String
    Public Property ClassName As String 'Class name is the name of the underlying class used to perform the action
    Public Property ClassDesc As String
    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property ClassGroup As String 'Used mainly for Search
    Public Property AutomationId As String
    Public Property AutomationName As String
    Public Property WithData As String 'Data that will be passed to the called Automation
    Public Property WithAttachments As clsActionFileSelection ' List of files (attachments) to be passed to the called Automation
    Public Property AssignReturnValueTo As String
    Public Property DontWait As Boolean
    ''' <summary>
    ''' The constructor does not set this, so it stays Nothing until assigned; ScheduleEnabled
    ''' checks for that before reading it.
    ''' </summary>
    Public Property Scheduled As clsActionScheduledExecution

    Public Sub New()
        Me.ClassName = "Call"
        Me.ClassDesc = "Call Automation"
        Me.ClassGroup = "Flow"
        Me.AutomationId = ""
        Me.AutomationName = ""
        Me.WithData = ""
        Me.AssignReturnValueTo = ""
        ' Each new instance gets its own key from TGlobals.UniqueKey. WithAttachments starts as a
        ' new clsActionFileSelection rather than Nothing.
        Me._id = TGlobals.UniqueKey
        Me.WithAttachments = New clsActionFileSelection()
    End Sub

    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim sRet As String = ""
            ' The "target =" prefix appears only when the call waits and a target is set. The
            ' variable name is passed through RemoveEnclosings with the TGlobals enclose markers.
            If Me.DontWait = False AndAlso Me.AssignReturnValueTo.Length > 0 Then
                sRet = TGlobals.MarkUp(Me.AssignReturnValueTo.RemoveEnclosings(TGlobals.ReplaceEncloseStart, TGlobals.ReplaceEncloseEnd), TGlobals.Theme.SyntaxColor.AssignToColor, True) & TGlobals.MarkUp("=")
            End If
            sRet &= TGlobals.MarkUp("Call", TGlobals.Theme.SyntaxColor.IfBlock)
            sRet &= TGlobals.MarkUpUnQuoted(Me.AutomationName, "", True)
            ' Data without attachments is shown as one markup, passed through
            ' TruncateWithElipses(100) and EncloseInQuotesIfNotVar. Once attachments exist, the
            ' data is shown in full and the parenthesis stays open so the attachment list can
            ' follow. For example, data X plus files gives ( X , files ), and files alone give (
            ' files ).
            If Me.WithData.Length > 0 And HasAttachments = False Then
                sRet &= TGlobals.MarkUp("(" & Me.WithData.TruncateWithElipses(100).EncloseInQuotesIfNotVar() & ")", TGlobals.Theme.SyntaxColor.IfVar)
            Else
                If Me.WithData.Length > 0 Then
                    sRet &= TGlobals.MarkUp("(")
                    sRet &= TGlobals.MarkUp(Me.WithData, TGlobals.Theme.SyntaxColor.IfVar, True)
                    If HasAttachments = False Then
                        sRet &= TGlobals.MarkUp(")")
                    End If
                End If
                If HasAttachments Then
                    If Me.WithData.Length > 0 Then
                        sRet &= TGlobals.MarkUp(",")
                    Else
                        sRet &= TGlobals.MarkUp("(")
                    End If
                    sRet &= Me.WithAttachments.ActionDescription
                    sRet &= TGlobals.MarkUp(")")

                End If
            End If

            ' The no-wait note and the schedule markup are added only for calls that do not wait.
            If Me.DontWait Then
                sRet &= TGlobals.MarkUp("(Dont Wait For Completion)", TGlobals.Theme.SyntaxColor.Param1)
                sRet &= TGlobals.MarkUpSchedule(Me.Scheduled)
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' The AutomationName parameter hides the property of the same name, so the caller's value is
    ''' the one that appears in the text.
    ''' </summary>
    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property LogDescription(ByVal AutomationName As String) As String
        Get
            Try


                If Me.DontWait Then
                    ' Scheduled.Description is read only when ScheduleEnabled is True, which
                    ' already requires Scheduled to be set. Any exception yields an empty string.
                    If Me.ScheduleEnabled Then
                        Return String.Format("Calling Automation {0}{1} (no wait) with", AutomationName, Scheduled.Description)
                    Else
                        Return String.Format("Calling Automation {0} (no wait) with", AutomationName)
                    End If
                Else
                    Return String.Format("Calling Automation {0} with", AutomationName)
                End If


            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ScheduleEnabled As Boolean
        Get
            Try
                If IsNothing(Me.Scheduled) = False Then
                    Return Me.Scheduled.Enabled
                End If
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    <JsonIgnore, LiteDB.BsonIgnore>
    Private ReadOnly Property HasAttachments As Boolean
        Get
            If Not IsNothing(Me.WithAttachments) Then
                Return Me.WithAttachments.HasFiles
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
