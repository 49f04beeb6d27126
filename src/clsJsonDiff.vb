' Computes and reverses JSON diffs between automation snapshots or raw JSON strings using the
' JsonDiffPatch library. The diff properties return a patch that leads from the previous JSON to
' the current JSON. The revert properties apply such a patch backwards to the newer JSON to
' rebuild the older one. Every property catches all exceptions and returns an empty string, so
' callers cannot tell a failure from no change.
Imports JsonDiffPatchDotNet
Public Class clsJsonDiff

    ''' <summary>
    ''' Both automations are serialised with ToStringCompressed so they are compared in the same
    ''' compact form; identical output returns an empty string instead of calling Diff.
    ''' </summary>
    Default Public ReadOnly Property AutomationDiff(ByVal ThisAutomation As clsAutomation, ByVal PreviousAutomation As clsAutomation) As String
        Get
            Try
                Dim CurrentJson As String = ThisAutomation.ToStringCompressed()
                Dim PreviousJson As String = PreviousAutomation.ToStringCompressed()
                If PreviousJson <> CurrentJson Then
                    Dim Differ As JsonDiffPatch = New JsonDiffPatch()
                    Dim patch = Differ.Diff(PreviousJson, CurrentJson)
                    Return patch
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property AutomationRevertedJson(ByVal ThisAutomation As clsAutomation, ByVal PatchJson As String) As String
        Get
            Try
                Dim Differ As JsonDiffPatch = New JsonDiffPatch()
                ' Unpatch applies the patch in reverse, so the current automation's JSON plus a
                ' patch from AutomationDiff gives back the previous automation's JSON.
                Dim unpatched = Differ.Unpatch(ThisAutomation.ToStringCompressed(), PatchJson)
                Return unpatched
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property JsonDiff(ByVal CurrentJson As String, ByVal PreviousJson As String) As String
        Get
            Try
                ' Plain string inequality, so JSON that differs only in whitespace or key order
                ' still reaches Diff.
                If CurrentJson <> PreviousJson Then
                    Dim Differ As JsonDiffPatch = New JsonDiffPatch()
                    Dim patch = Differ.Diff(PreviousJson, CurrentJson)
                    Return patch
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property JsonPatched(ByVal Json As String, ByVal PatchJson As String) As String
        Get
            Try
                Dim Differ As JsonDiffPatch = New JsonDiffPatch()
                ' Unpatch reverses the patch, so passing the current JSON and a patch from
                ' JsonDiff returns the previous JSON.
                Dim unpatched = Differ.Unpatch(Json, PatchJson)
                Return unpatched
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

End Class
