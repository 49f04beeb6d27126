' Holds the settings for an on-error flow step: which recovery to take, its retry, label or
' automation parameters, and whether to also send an error report and pause the message source.
' The constructor assigns a new id and fills SendTo and ErrorText with placeholder templates, each
' name wrapped in TGlobals.ReplaceEncloseStart and ReplaceEncloseEnd. ActionDescription reads the
' current settings to build a readable summary, and ToString serialises the object to JSON with
' TGlobals.JsonSettings. ClassGroup and ActionDescription are marked JsonIgnore and BsonIgnore, so
' they stay out of JSON and LiteDB storage.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionOnError

    Public Property _id As String
    Public Property ClassName As String = "OnError"
    Public Property ClassDesc As String = "On Error"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Flow"
    ''' <summary>
    ''' Stored as a plain Integer holding an ErrorOptionType value; a number outside the enum
    ''' matches no Case in ActionDescription, so only the report and pause text can appear.
    ''' </summary>
    Public Property ErrorOption As Integer
    ''' <summary>
    ''' The ErrorOption numbers. Ignore is "Resume Next": the error is logged and the next step runs.
    ''' </summary>
    Public Enum ErrorOptionType
        Ignore = 0
        Retry = 1
        GoToLabel = 2
        ExecuteAutomation = 3
    End Enum
    Public Property PassToAutomationID As String = ""
    Public Property PassToAutomationName As String = ""
    Public Property GotoLabel As String = ""
    Public Property SendError As Boolean
    Public Property SendTo As String = ""
    Public Property ErrorText As String = ""
    ''' <summary>
    ''' Shown in ActionDescription as milliseconds; zero or less leaves the pause text out.
    ''' </summary>
    Public Property RetryPauseFor As Integer = 500
    ''' <summary>
    ''' A value of 1 reads "(Once)", above 1 reads "(N Times)", and zero or less leaves the count
    ''' out.
    ''' </summary>
    Public Property RetryCount As Integer = 1
    Public Property PauseAccount As Boolean

    ''' <summary>
    ''' Unlike the other members this is a field, and nothing in this class reads or writes it.
    ''' </summary>
    Public RetryNumber As Integer

    Public Sub New()
        _id = TGlobals.UniqueKey

        SendTo = $"{TGlobals.ReplaceEncloseStart}SolutionEmail{TGlobals.ReplaceEncloseEnd}"

        ' The interpolated string spans several source lines, so its line breaks and column
        ' spacing are part of the template text.
        ErrorText = $"Message Source:     {TGlobals.ReplaceEncloseStart}MessageSourceName{TGlobals.ReplaceEncloseEnd}
Automation:         {TGlobals.ReplaceEncloseStart}AutomationName{TGlobals.ReplaceEncloseEnd}
Failed With Error:  {TGlobals.ReplaceEncloseStart}LastErrorText{TGlobals.ReplaceEncloseEnd}

Automation Log:
------------------------------------
{TGlobals.ReplaceEncloseStart}AutomationLog{TGlobals.ReplaceEncloseEnd}
------------------------------------
Message:
{TGlobals.ReplaceEncloseStart}Msg_Subject{TGlobals.ReplaceEncloseEnd}

{TGlobals.ReplaceEncloseStart}Msg_Body{TGlobals.ReplaceEncloseEnd}"
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim result As String = ""
            ' Each case appends its own fragments; for example Retry with RetryCount 3 and
            ' RetryPauseFor 500 yields "Retry", then "(3 Times)", then "(Pause For 500ms)".
            Select Case ErrorOption

                Case ErrorOptionType.Ignore 'Resume Next
                    result = result & TGlobals.MarkUp("Resume Next", "", False)

                Case ErrorOptionType.Retry
                    result &= TGlobals.MarkUp("Retry", "", False)
                    If RetryCount > 0 Then
                        If RetryCount = 1 Then
                            result &= TGlobals.MarkUp("(Once)", TGlobals.Theme.SyntaxColor.Param1, False)
                        Else
                            result &= TGlobals.MarkUp($"({RetryCount} Times)", TGlobals.Theme.SyntaxColor.Param1, False)
                        End If
                    End If
                    If RetryPauseFor > 0 Then
                        result &= TGlobals.MarkUp($"(Pause For {RetryPauseFor}ms)", TGlobals.Theme.SyntaxColor.Param1, False)
                    End If

                Case ErrorOptionType.GoToLabel
                    result &= TGlobals.MarkUp("Go To", "", False) & TGlobals.MarkUp(GotoLabel, TGlobals.Theme.SyntaxColor.Label, False)

                Case ErrorOptionType.ExecuteAutomation
                    ' Shows PassToAutomationName when it is not empty, otherwise the ID; IIf
                    ' returns Object, hence the ToString.
                    result &= TGlobals.MarkUp("Execute Automation", "", False) & TGlobals.MarkUp(IIf(PassToAutomationName.Length > 0, PassToAutomationName, PassToAutomationID).ToString, TGlobals.Theme.SyntaxColor.Param1, False)

            End Select

            ' The report and pause fragments follow whichever option text was built, whatever
            ' ErrorOption is.
            If SendError Then
                result &= TGlobals.MarkUp("Send Error Report To", "", False) & TGlobals.MarkUp(SendTo, TGlobals.Theme.SyntaxColor.Param2, False)
            End If

            If PauseAccount Then
                result &= TGlobals.MarkUp("Then Pause Message Source", "", False)
            End If

            Return result

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
