' Stand-in for PowerShell's hosting API (System.Management.Automation: PowerShell, PSObject, PSDataCollection,
' PSDataStreams, ErrorRecord). Windows PowerShell does not run under Mono, so each invocation is handed on to the
' installed PowerShell 7 (`pwsh`, the dotnet tool `PowerShell`) as a child process: the statements, commands,
' scripts and parameters added here become one script file, each output object comes back as its text and each
' error as an ErrorRecord holding the error's message.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks

Namespace System.Management.Automation

    Public Class PowerShell

        Private Class PSCommandItem
            Public IsScript As Boolean
            Public Text As String
            Public Parameters As New List(Of KeyValuePair(Of String, Object))
        End Class

        Private ReadOnly SessionState As Runspaces.InitialSessionState
        Private ReadOnly Statements As New List(Of List(Of PSCommandItem)) From {New List(Of PSCommandItem)}

        Public ReadOnly Property Streams As New PSDataStreams
        Public ReadOnly Property HadErrors As Boolean

        Private Sub New(iss As Runspaces.InitialSessionState)
            SessionState = iss
        End Sub

        Public Shared Function Create(initialSessionState As Runspaces.InitialSessionState) As PowerShell
            Return New PowerShell(initialSessionState)
        End Function

        Public Function AddCommand(cmdlet As String) As PowerShell
            Statements.Last.Add(New PSCommandItem With {.Text = cmdlet})
            Return Me
        End Function

        Public Function AddScript(script As String) As PowerShell
            Statements.Last.Add(New PSCommandItem With {.IsScript = True, .Text = script})
            Return Me
        End Function

        Public Function AddStatement() As PowerShell
            If Statements.Last.Count > 0 Then Statements.Add(New List(Of PSCommandItem))
            Return Me
        End Function

        ''' <summary>A parameter without a value is a switch that is present.</summary>
        Public Function AddParameter(parameterName As String) As PowerShell
            Return AddParameter(parameterName, True)
        End Function

        Public Function AddParameter(parameterName As String, value As Object) As PowerShell
            If Statements.Last.Count = 0 Then Throw New InvalidOperationException("A command is required to add a parameter.")
            Statements.Last.Last.Parameters.Add(New KeyValuePair(Of String, Object)(parameterName, value))
            Return Me
        End Function

        ''' <summary>Starts pwsh on the script built so far; the result's wait handle is set when it exits.</summary>
        Public Function BeginInvoke() As IAsyncResult
            Dim ScriptPath As String = Path.Combine(Path.GetTempPath(), $"ps-{Guid.NewGuid():N}.ps1")
            File.WriteAllText(ScriptPath, BuildScript(), New UTF8Encoding(True))
            Dim Args As String = "-NoLogo -NoProfile -NonInteractive"
            If SessionState IsNot Nothing AndAlso SessionState.ExecutionPolicy.HasValue Then
                Args &= " -ExecutionPolicy " & SessionState.ExecutionPolicy.Value.ToString
            End If
            Dim Info As New ProcessStartInfo(PwshPath(), $"{Args} -File ""{ScriptPath}""") With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True,
                .StandardOutputEncoding = Encoding.UTF8, .StandardErrorEncoding = Encoding.UTF8}
            Dim Child As Process
            Try
                Child = Process.Start(Info)
            Catch
                File.Delete(ScriptPath)
                Throw
            End Try
            Child.StandardInput.Close()
            Return Task.Run(Function() ReadChild(Child, ScriptPath))
        End Function

        Public Function EndInvoke(asyncResult As IAsyncResult) As PSDataCollection(Of PSObject)
            Return DirectCast(asyncResult, Task(Of PSDataCollection(Of PSObject))).GetAwaiter().GetResult()
        End Function

        ''' <summary>
        ''' Output lines are "O:" or "E:" with the Base64 of the UTF-8 text; anything else the child prints
        ''' (host, warning and progress streams) is not part of the result.
        ''' </summary>
        Private Function ReadChild(Child As Process, ScriptPath As String) As PSDataCollection(Of PSObject)
            Try
                Dim ErrText = Child.StandardError.ReadToEndAsync()
                Dim Output As New PSDataCollection(Of PSObject)
                Dim Line As String = Child.StandardOutput.ReadLine()
                Do While Line IsNot Nothing
                    If Line.Length >= 2 AndAlso Line(1) = ":"c AndAlso "OE".IndexOf(Line(0)) >= 0 Then
                        Dim Text As String = Encoding.UTF8.GetString(Convert.FromBase64String(Line.Substring(2)))
                        If Line(0) = "O"c Then Output.Add(New PSObject(Text)) Else Streams.Error.Add(New ErrorRecord(Text))
                    End If
                    Line = Child.StandardOutput.ReadLine()
                Loop
                Child.WaitForExit()
                If Child.ExitCode <> 0 AndAlso Streams.Error.Count = 0 AndAlso ErrText.Result.Trim.Length > 0 Then
                    Streams.Error.Add(New ErrorRecord(ErrText.Result.Trim))
                End If
                _HadErrors = Streams.Error.Count > 0
                Return Output
            Finally
                Child.Dispose()
                Try
                    File.Delete(ScriptPath)
                Catch
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Each statement becomes one pipeline inside a script block whose output and errors (2>&amp;1) are
        ''' written back one record a line. Scripts are dot-sourced so that what they define (functions,
        ''' variables) is seen by later statements, as in one runspace; parameters are splatted. A terminating
        ''' error ends the run and comes back as an error record (a script that does not parse, as the parser's message).
        ''' </summary>
        Private Function BuildScript() As String
            Dim sb As New StringBuilder
            sb.AppendLine("try {")
            sb.AppendLine("& {")
            Dim ArgNo As Integer = 0
            For Each Statement In Statements
                If Statement.Count = 0 Then Continue For
                Dim Pipeline As New List(Of String)
                For Each Item In Statement
                    ArgNo += 1
                    Dim ArgVar As String = $"$__psArgs{ArgNo}"
                    sb.Append(ArgVar).Append(" = @{")
                    sb.Append(String.Join("; ", Item.Parameters.Select(Function(p) $"{Literal(p.Key)} = {Literal(p.Value)}")))
                    sb.AppendLine("}")
                    If Item.IsScript Then
                        Pipeline.Add($". ([scriptblock]::Create({Literal(Item.Text)})) @{ArgVar.Substring(1)}")
                    Else
                        Pipeline.Add($"& {Literal(Item.Text)} @{ArgVar.Substring(1)}")
                    End If
                Next
                sb.AppendLine(String.Join(" | ", Pipeline))
            Next
            sb.AppendLine("} 2>&1 | ForEach-Object {")
            sb.AppendLine("  if ($_ -is [System.Management.Automation.ErrorRecord]) { $k = 'E:'; $t = $_.ToString() }")
            sb.AppendLine("  elseif ($null -ne $_) { $k = 'O:'; $t = [string]$_ } else { return }")
            sb.AppendLine("  [Console]::Out.WriteLine($k + [Convert]::ToBase64String([Text.Encoding]::UTF8.GetBytes($t)))")
            sb.AppendLine("}")
            sb.AppendLine("} catch {")
            sb.AppendLine("  $t = $_.ToString(); $x = $_.Exception")
            sb.AppendLine("  if ($x -is [System.Management.Automation.MethodInvocationException] -and $x.InnerException) { $t = $x.InnerException.Message }")
            sb.AppendLine("  [Console]::Out.WriteLine('E:' + [Convert]::ToBase64String([Text.Encoding]::UTF8.GetBytes($t)))")
            sb.AppendLine("}")
            Return sb.ToString
        End Function

        ''' <summary>A PowerShell literal for a parameter value, keeping its .NET type.</summary>
        Private Shared Function Literal(Value As Object) As String
            Dim inv = CultureInfo.InvariantCulture
            Select Case True
                Case Value Is Nothing
                    Return "$null"
                Case TypeOf Value Is String
                    Dim s As String = DirectCast(Value, String)
                    For Each q In {"'"c, ChrW(&H2018), ChrW(&H2019), ChrW(&H201A), ChrW(&H201B)}
                        s = s.Replace(q.ToString, q & q)
                    Next
                    Return $"'{s}'"
                Case TypeOf Value Is Boolean
                    Return If(DirectCast(Value, Boolean), "$true", "$false")
                Case TypeOf Value Is Date
                    Return $"[datetime]::Parse('{DirectCast(Value, Date).ToString("o", inv)}', [cultureinfo]::InvariantCulture, 'RoundtripKind')"
                Case TypeOf Value Is Integer, TypeOf Value Is Long, TypeOf Value Is Single, TypeOf Value Is Double, TypeOf Value Is Decimal
                    Dim Text As String = If(TypeOf Value Is Single OrElse TypeOf Value Is Double, DirectCast(Value, IFormattable).ToString("R", inv), DirectCast(Value, IFormattable).ToString(Nothing, inv))
                    Return $"[{Value.GetType.FullName}]'{Text}'"
                Case TypeOf Value Is Array
                    Dim Items As New List(Of String)
                    For Each Element In DirectCast(Value, Array)
                        Items.Add(Literal(Element))
                    Next
                    Return $"@({String.Join(", ", Items)})"
                Case Else
                    Return Literal(Convert.ToString(Value, inv))
            End Select
        End Function

        ''' <summary>pwsh from PATH, else from the dotnet tools folder (~/.dotnet/tools).</summary>
        Private Shared Function PwshPath() As String
            Dim Names As String() = If(Path.DirectorySeparatorChar = "\"c, {"pwsh.exe"}, {"pwsh"})
            Dim Folders As New List(Of String)((If(Environment.GetEnvironmentVariable("PATH"), "")).Split(Path.PathSeparator))
            Folders.Add(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".dotnet", "tools"))
            For Each Folder In Folders
                If Folder.Length = 0 Then Continue For
                For Each Name In Names
                    If File.Exists(Path.Combine(Folder, Name)) Then Return Path.Combine(Folder, Name)
                Next
            Next
            Return Names(0)
        End Function

    End Class

    Public Class PSDataStreams
        Public ReadOnly Property [Error] As New PSDataCollection(Of ErrorRecord)
    End Class

    Public Class PSDataCollection(Of T)
        Inherits Collection(Of T)

        ''' <summary>Returns the items and empties the collection.</summary>
        Public Function ReadAll() As Collection(Of T)
            Dim Items As New Collection(Of T)(Me.ToList)
            Clear()
            Return Items
        End Function
    End Class

    ''' <summary>An output object as the text pwsh gave for it.</summary>
    Public Class PSObject
        Private ReadOnly Text As String

        Friend Sub New(ObjectText As String)
            Text = ObjectText
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>An error the script wrote or threw, as its message.</summary>
    Public Class ErrorRecord
        Private ReadOnly Message As String

        Friend Sub New(ErrorMessage As String)
            Message = ErrorMessage
        End Sub

        Public Overrides Function ToString() As String
            Return Message
        End Function
    End Class

End Namespace
