' Runs a PowerShell command, an inline script or a .ps1 file in-process and returns its text
' output, or its error text, in a clsPowerShellResult. PowerShellExecute first decides which of
' the three forms the settings describe. It then builds one pipeline: module imports, a Write-Host
' override, the script or command with its table-driven parameters, and Out-String. The pipeline
' runs asynchronously, and the wait is limited by the configured timeout. The helpers add the
' import statements, bind parameters and flatten the output objects into trimmed, non-blank lines.
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Text

Public Class clsPowerShell

    ''' <summary>
    ''' Message is set to a success description before running, and is replaced by error text if
    ''' anything fails later.
    ''' </summary>
    Public Function PowerShellExecute(Settings As clsActionPowerShell) As clsPowerShellResult

        Dim fnReturn As New clsPowerShellResult

        Try

            'Check variables
            Dim Command As String = Settings.CommandNameOrScript.Trim
            Dim ScriptFile As String = Settings.ScriptFile
            Dim Script As String = ""

            If Command.Length = 0 And ScriptFile.Length = 0 Then
                fnReturn.Message = "Could not execute PowerShell command. No command or script file specified."
                fnReturn.IsError = True
                Return fnReturn
            End If

            ' When no script file is given and the command holds ".ps1" after its first character,
            ' the command is treated as a file path, so "C:\Scripts\run.ps1" is run as a script
            ' file.
            If Command.Length > 0 And ScriptFile.Length = 0 Then
                If Command.ToLower.IndexOf(".ps1") > 0 Then
                    'cater for single space in command name to script
                    ScriptFile = Command
                    Command = ""
                End If
            End If

            If ScriptFile.Length > 0 Then
                'Check this file
                If ScriptFile.CheckFileExists = False Then
                    fnReturn.Message = $"Could not execute PowerShell script {ScriptFile}. File does not exist."
                    fnReturn.IsError = True
                    Return fnReturn
                End If
                fnReturn.Message = $"Executed PowerShell script {ScriptFile}."
                'read script
                Script = ScriptFile.ReadFileToString
                ' The file's text is run through AddScript rather than from disk, so these
                ' automatic variables are replaced with the quoted folder and file path.
                Script = Script.ReplaceCaseInsensitive("$PSScriptRoot", ScriptFile.DirectoryFromPath.EncloseInQuotes)
                Script = Script.ReplaceCaseInsensitive("$PSCommandPath", ScriptFile.EncloseInQuotes)
                Command = ""
            ElseIf Command.Contains(" ") Or Command.Contains("|") Or Command.Contains(vbLf) Then
                'multiline is a script not a command, script wont be clever about parenting within quotes
                Script = Command
                ' Inline scripts have no file, so both variables are replaced with the quoted
                ' application root.
                Script = Script.ReplaceCaseInsensitive("$PSScriptRoot", TGlobals.LocalSettings.ApplicationRoot.EncloseInQuotes)
                Script = Script.ReplaceCaseInsensitive("$PSCommandPath", TGlobals.LocalSettings.ApplicationRoot.EncloseInQuotes)
                Command = ""
                fnReturn.Message = "Executed PowerShell script"
            Else
                fnReturn.Message = $"Executed PowerShell command {Command}"
            End If

            Dim UserName As String = Settings.UserName
            Dim Password As String = Settings.Password
            Dim Host As String = Settings.Host
            Dim TimeoutSeconds As Integer = Settings.TimeoutSeconds
            ' Zero or negative falls back to 60 seconds; 30 seconds becomes 30000 ms for the wait.
            If TimeoutSeconds <= 0 Then TimeoutSeconds = 60
            Dim TimeoutMS As Integer = TimeoutSeconds * 1000

            Dim SecurePassword As New System.Security.SecureString
            If Password.Length > 0 Then
                For Each chrPassword As Char In Password.ToCharArray
                    SecurePassword.AppendChar(chrPassword)
                Next
            End If

            '1.0 - PS script object
            '   ----------------------
            Dim iss As InitialSessionState = System.Management.Automation.Runspaces.InitialSessionState.CreateDefault()
            'note - due to known issue in PS (<8) modules sometimes do not load automically. The workaround is to call import commands as the first statement in the Powershell script.
            iss.ExecutionPolicy = Microsoft.PowerShell.ExecutionPolicy.Unrestricted 'Set Execution Policy to unrestricted for this process
            Dim PS As System.Management.Automation.PowerShell = System.Management.Automation.PowerShell.Create(iss) 'Create the PowerShell object
            AddImportCommands(PS, Settings.ImportModules)
            ' Write-Host is redefined to write to the output stream, so its text appears in the
            ' returned result. AddStatement ends that statement, so the script that follows is not
            ' piped into it.
            PS.AddScript("function Write-Host($out) {Write-Output $out}")
            PS.AddStatement()

            'add script, command or script file to PS
            '   ----------------------------------------
            If Script.Length > 0 Then
                PS.AddScript(Script)
            ElseIf Command.Length > 0 Then
                PS.AddCommand(Command)
            End If

            ' Parameters bind to the last command added, which is the script or command above. A
            ' binding failure stops the run before anything executes.
            If Settings.ParamTable.Length > 0 Then
                If AttachPSParametersToCommand(PS, Settings.ParamTable) = False Then
                    fnReturn.Message = "Could not attach parameters To PowerShell command"
                    fnReturn.IsError = True
                    Return fnReturn
                End If
            End If

            'make sure its a string (otherwise output gets truncated at 80 chars)
            PS.AddCommand("Out-String").AddParameter("width", 4096)

            'Async pipeline with events vs Synchronous pipeline
            'https://www.red-gate.com/simple-talk/dotnet/net-framework/introduction-to-asynchronous-pipelines-with-powershell-3/
            Dim result As System.IAsyncResult = PS.BeginInvoke()
            ' WaitOne returns False when the timeout passes first, which produces the timeout
            ' message instead of a result.
            If result.AsyncWaitHandle.WaitOne(TimeoutMS) Then
                Dim Results As System.Management.Automation.PSDataCollection(Of PSObject) = PS.EndInvoke(result)
                ' When HadErrors is set, the output is discarded and every error record is
                ' returned as one line each.
                If PS.HadErrors = False Then
                    fnReturn.ReturnValue = ParsePSPipelineResult(Results)
                Else
                    'Check for errors(!)
                    Dim errors As System.Collections.ObjectModel.Collection(Of ErrorRecord) = PS.Streams.Error.ReadAll()
                    Dim sbOutput As New System.Text.StringBuilder
                    For Each PSError As System.Management.Automation.ErrorRecord In errors
                        sbOutput.AppendLine(PSError.ToString)
                    Next
                    fnReturn.Message = sbOutput.ToString.Trim
                    fnReturn.IsError = True
                End If
            Else
                fnReturn.Message = $"Powershell Timeout. The command or script did not complete within {TimeoutSeconds} seconds."
                fnReturn.IsError = True
            End If

            Return fnReturn

        Catch ex As Exception
            fnReturn.Message = Err.Description
            fnReturn.IsError = True
            Return fnReturn
        End Try

    End Function

    ''' <summary>
    ''' Each non-blank, trimmed module name becomes its own Import-Module -Name &lt;name&gt; -Global
    ''' statement ahead of the script. For example "ModA, ,ModB" adds two imports, and an empty
    ''' string adds none. Errors here are ignored.
    ''' </summary>
    Private Sub AddImportCommands(PS As PowerShell, ImportModules As String)
        Try
            If String.IsNullOrEmpty(ImportModules) = False Then
                Dim ModulesToImport = ImportModules.SplitToList(",", True)
                For Each ModuleToImport In ModulesToImport
                    ModuleToImport = ModuleToImport.Trim
                    If ModuleToImport.Length > 0 Then
                        PS.AddStatement() 'Add with a line return. This should load the modules
                        PS.AddCommand("Import-Module")
                        PS.AddParameter("Name", ModuleToImport)
                        PS.AddParameter("Global")
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns each output object into text, splits it into lines, and drops lines that are blank
    ''' before or after TrimBlanks. The kept lines are joined with line breaks and the whole is
    ''' trimmed. An exception yields "".
    ''' </summary>
    Private Function ParsePSPipelineResult(Results As PSDataCollection(Of PSObject)) As String

        Try

            'Combine all of the PS objects into a StringBuilder:
            Dim sbOutput As New StringBuilder
            Dim strLine As String = ""
            For Each PSObj As PSObject In Results
                Dim strObject As String = PSObj.ToString
                If strObject.Length = 0 Then Continue For
                Dim Lines = strObject.SplitToListCrLf(False)
                For Each strLine In Lines
                    If strLine.Length = 0 Then Continue For
                    strLine = strLine.TrimBlanks
                    If strLine.Length = 0 Then Continue For
                    sbOutput.AppendLine(strLine)
                Next
            Next

            Return sbOutput.ToString.Trim

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads a Name|Value|Type table and adds one parameter per row that has a name, after removing
    ''' a leading "$". A row with no value becomes a switch parameter. A value starting "array:"
    ''' becomes a string array, and otherwise the type selects the conversion. An unlisted type adds
    ''' nothing, and any exception returns False.
    ''' </summary>
    Private Function AttachPSParametersToCommand(ByVal PS As PowerShell, ByVal ParamsTableData As String) As Boolean

        Try

            Dim ParamTable As New clsTableData
            ParamTable.FormatString = "Name|Value|Type"
            ParamTable.TableString = ParamsTableData

            For Row As Integer = 0 To ParamTable.RowCount - 1
                Dim ParamName As String = ParamTable.RowColString(Row, 0)
                Dim ParamValue As String = ParamTable.RowColString(Row, 1)
                Dim ParamType As String = ParamTable.RowColString(Row, 2)
                If ParamName.Length > 0 Then

                    'remove $ variable
                    ParamName = ParamName.TrimStartIfEqualTo("$")

                    If ParamValue.Length > 0 Then

                        'Handle Arrays first
                        If ParamValue.ToLower.StartsWith("array:") Then
                            ' Only the first "array:" is removed, case-insensitively, and spaces
                            ' are then removed, so "Array: a, b,c" becomes the array a, b, c.
                            ParamValue = Replace(ParamValue, "array:", "", 1, 1, CompareMethod.Text)
                            ParamValue = ParamValue.Replace(" ", "").Trim
                            Dim [ParamArray] = Split(ParamValue, ",")
                            PS.AddParameter(ParamName, [ParamArray])
                            Continue For
                        End If

                        Select Case ParamType

                            Case "String", ""
                                PS.AddParameter(ParamName, ParamValue)

                            Case "Integer"
                                PS.AddParameter(ParamName, ParamValue.IntFromString)

                            Case "Long"
                                PS.AddParameter(ParamName, ParamValue.LngFromString)

                            Case "Single"
                                PS.AddParameter(ParamName, ParamValue.SngFromString)

                            Case "Double"
                                PS.AddParameter(ParamName, ParamValue.DblFromString)

                            Case "Decimal"
                                PS.AddParameter(ParamName, ParamValue.DecimalFromString)

                            Case "DateTime"
                                PS.AddParameter(ParamName, ParamValue.DateFromString)

                            Case "Boolean"
                                PS.AddParameter(ParamName, ParamValue.BoolFromString)

                        End Select

                    Else
                        PS.AddParameter(ParamName)
                    End If

                End If
            Next

            Return True

        Catch
            Return False
        End Try

    End Function

End Class
