Imports ThinkAutomationCoreClasses.ThinkAutomation
Namespace Global.ThinkAutomationCoreClasses
Module CoreExtensionMethods
    Private strReservedWords As List(Of String)

    <System.Runtime.CompilerServices.Extension>
    Public Function IsSQLReservedWord(Word As String) As Boolean
        Try
            ' Built once on first use; entries are trimmed, lowercased and deduplicated.
            If strReservedWords Is Nothing Then
                strReservedWords = New List(Of String)
                Dim guidebook As List(Of String) = ThinkAutomation.My.Resources.ReservedWords.Split(","c).ToList
                For Each str As String In guidebook
                    str = str.Trim.ToLower()
                    If str.Length > 0 AndAlso Not strReservedWords.Contains(str) Then _
                    strReservedWords.Add(str)
                Next
            End If

            If strReservedWords.Contains(Word.Trim.ToLower()) Then Return True

            Return False
        Catch
            ' Any failure, including a Nothing word, counts as reserved.
            Return True
        End Try
    End Function
End Module
End Namespace
