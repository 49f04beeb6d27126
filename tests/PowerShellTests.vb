Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' The PowerShell step through clsPowerShell.PowerShellExecute, run by PowerShell 7 (pwsh) as .ci/run installs it.
Public Class PowerShellTests

    Private Shared ReadOnly NL As String = Environment.NewLine

    Private Shared Function Run(Settings As clsActionPowerShell) As clsPowerShellResult
        If TGlobals.LocalSettings Is Nothing Then TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.GetTempPath()) With {.Settings = New clsSettings}
        Return New clsPowerShell().PowerShellExecute(Settings)
    End Function

    ''' <summary>Rows of the step's parameter table (Name, Value, Type).</summary>
    Private Shared Function Table(ParamArray Rows As String()()) As String
        Return String.Join(ChrW(27), Rows.Select(Function(r) String.Join(vbTab, r)))
    End Function

    Private Shared Function TempFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "ps-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    <Fact>
    Public Sub BareCommandTakesItsParametersFromTheTable()
        Dim Result = Run(New clsActionPowerShell With {
            .CommandNameOrScript = "Get-Date",
            .ParamTable = Table({"Year", "2020", "Integer"}, {"Month", "3", "Integer"}, {"Day", "4", "Integer"}, {"$Format", "yyyy-MM-dd", "String"})})
        Assert.False(Result.IsError, Result.Message)
        Assert.Equal("2020-03-04", Result.ReturnValue)
        Assert.Equal("Executed PowerShell command Get-Date", Result.Message)
    End Sub

    <Fact>
    Public Sub ScriptParametersTakeArraysAndSwitches()
        ' "array:" values bind as a list and a row without a value as a switch.
        Dim Result = Run(New clsActionPowerShell With {
            .CommandNameOrScript = "param([int[]]$N, [switch]$Twice) ($N | Measure-Object -Sum).Sum * $(if ($Twice) {2} else {1})",
            .ParamTable = Table({"N", "array:1, 2, 3", "String"}, {"Twice", "", ""})})
        Assert.False(Result.IsError, Result.Message)
        Assert.Equal("12", Result.ReturnValue)
    End Sub

    <Fact>
    Public Sub InlineScriptWithAPipeReturnsItsOutputLines()
        ' Write-Host is redefined so that its text joins the output.
        Dim Result = Run(New clsActionPowerShell With {
            .CommandNameOrScript = "Write-Host 'start'" & vbLf & "1..5 | Where-Object { $_ % 2 } | ForEach-Object { ""odd $_"" }"})
        Assert.False(Result.IsError, Result.Message)
        Assert.Equal($"start{NL}odd 1{NL}odd 3{NL}odd 5", Result.ReturnValue)
        Assert.Equal("Executed PowerShell script", Result.Message)
    End Sub

    <Fact>
    Public Sub ScriptFileFindsItsFolderThroughPSScriptRoot()
        Dim Folder = TempFolder()
        Try
            File.WriteAllText(Path.Combine(Folder, "data.txt"), "hello from the data file")
            Dim Script As String = Path.Combine(Folder, "read.ps1")
            File.WriteAllText(Script, "Get-Content (Join-Path $PSScriptRoot 'data.txt')" & vbLf & "Split-Path -Leaf $PSCommandPath")

            Dim Result = Run(New clsActionPowerShell With {.ScriptFile = Script})
            Assert.False(Result.IsError, Result.Message)
            Assert.Equal($"hello from the data file{NL}read.ps1", Result.ReturnValue)
            Assert.Equal($"Executed PowerShell script {Script}.", Result.Message)

            ' A command text naming a .ps1 file runs that file the same way.
            Result = Run(New clsActionPowerShell With {.CommandNameOrScript = Script})
            Assert.Equal($"hello from the data file{NL}read.ps1", Result.ReturnValue)
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ModulesAreImportedBeforeTheCommandRuns()
        Dim Folder = TempFolder()
        Try
            Dim ModuleFile As String = Path.Combine(Folder, "Greeting.psm1")
            File.WriteAllText(ModuleFile, "function Get-Greeting([string]$Name) { ""Hello $Name"" }")
            Dim Result = Run(New clsActionPowerShell With {
                .ImportModules = ModuleFile, .CommandNameOrScript = "Get-Greeting", .ParamTable = Table({"Name", "World", "String"})})
            Assert.False(Result.IsError, Result.Message)
            Assert.Equal("Hello World", Result.ReturnValue)
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorsReplaceTheOutput()
        ' A written error discards the output collected so far; a thrown one ends the script.
        Dim Result = Run(New clsActionPowerShell With {.CommandNameOrScript = "Write-Output 'partial'; Write-Error 'disk full'"})
        Assert.True(Result.IsError)
        Assert.Equal("disk full", Result.Message)
        Assert.Null(Result.ReturnValue)

        Result = Run(New clsActionPowerShell With {.CommandNameOrScript = "throw 'stopped here'; 'never'"})
        Assert.True(Result.IsError)
        Assert.Equal("stopped here", Result.Message)
    End Sub

    <Fact>
    Public Sub ScriptThatOutrunsTheTimeoutIsReported()
        Dim Result = Run(New clsActionPowerShell With {.CommandNameOrScript = "Start-Sleep -Seconds 6", .TimeoutSeconds = 1})
        Assert.True(Result.IsError)
        Assert.Equal("Powershell Timeout. The command or script did not complete within 1 seconds.", Result.Message)
    End Sub

    <Fact>
    Public Sub StepChecksCommandAndFileFirst()
        Dim Result = Run(New clsActionPowerShell)
        Assert.True(Result.IsError)
        Assert.Equal("Could not execute PowerShell command. No command or script file specified.", Result.Message)

        Dim Missing As String = Path.Combine(Path.GetTempPath(), "no-such-script-" & Guid.NewGuid.ToString("N") & ".ps1")
        Result = Run(New clsActionPowerShell With {.ScriptFile = Missing})
        Assert.True(Result.IsError)
        Assert.Equal($"Could not execute PowerShell script {Missing}. File does not exist.", Result.Message)
    End Sub

End Class
