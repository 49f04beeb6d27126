' Stand-in for PowerShell's InitialSessionState and ExecutionPolicy (System.Management.Automation; the hosting
' API of Windows PowerShell does not run under Mono): the session settings that PowerShell.Create hands on to
' the pwsh child process (see PowerShell.vb).
Namespace System.Management.Automation.Runspaces

    Public Class InitialSessionState

        ''' <summary>Nothing leaves pwsh's own policy in place; a value becomes its -ExecutionPolicy argument.</summary>
        Public Property ExecutionPolicy As Microsoft.PowerShell.ExecutionPolicy?

        Public Shared Function CreateDefault() As InitialSessionState
            Return New InitialSessionState
        End Function

    End Class

End Namespace

Namespace Microsoft.PowerShell

    Public Enum ExecutionPolicy
        Unrestricted = 0
    End Enum

End Namespace
