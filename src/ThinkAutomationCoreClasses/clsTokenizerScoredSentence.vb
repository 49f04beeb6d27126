' Pairs one sentence string with a Double score and adds no behavior of its own.
Imports ThinkAutomationCoreClasses.ThinkAutomation
Namespace Global.ThinkAutomationCoreClasses
Namespace ThinkAutomation

Public Class clsTokenizerScoredSentence

    Public Property Sentence As String
    Public Property Score As Double

End Class

End Namespace
End Namespace
