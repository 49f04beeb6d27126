''' <summary>
''' Records one change to an automation within a solution: who made it, a description and a diff,
''' with a fresh key and a UTC timestamp set at construction.
''' </summary>
Public Class clsAutomationRevision
    Public Property _id As String = ""
    Public Property SolutionId As String = ""
    Public Property AutomationId As String = ""
    Public Property RevisionDate As Date
    Public Property RevisionUser As String = ""
    Public Property RevisionDesc As String = ""
    Public Property Diff As String = ""

    Public Sub New()
        _id = UniqueKey
        RevisionDate = Now.ToUniversalTime
    End Sub

End Class
