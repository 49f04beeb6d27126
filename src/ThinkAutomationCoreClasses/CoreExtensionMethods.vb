Imports ThinkAutomationCoreClasses.ThinkAutomation
Namespace Global.ThinkAutomationCoreClasses
''' <summary>
''' Decides whether a word is an SQL reserved word by matching it case-insensitively against a
''' comma-separated resource list, which is parsed once into a shared list.
''' </summary>
Module CoreExtensionMethods
    ''' <summary>
    ''' Stays Nothing until the first call fills it, and later calls reuse it.
    ''' </summary>
    Private lstReservedWords As List(Of String)

    <System.Runtime.CompilerServices.Extension>
    Public Function IsSQLReservedWord(Word As String) As Boolean
        Try
            ' Built once on first use; entries are trimmed, lowercased and deduplicated.
            If lstReservedWords Is Nothing Then
                lstReservedWords = New List(Of String)
                Dim ReservedWordList As List(Of String) = ThinkAutomation.My.Resources.ReservedWords.Split(","c).ToList
                For Each str As String In ReservedWordList
                    str = str.Trim.ToLower()
                    ' Skips entries left empty by doubled or trailing commas.
                    If str.Length > 0 AndAlso Not lstReservedWords.Contains(str) Then _
                    lstReservedWords.Add(str)
                Next
            End If

            ' The word gets the same trim and lowercase as the list, so " Select " matches
            ' "select".
            If lstReservedWords.Contains(Word.Trim.ToLower()) Then Return True

            Return False
        Catch
            ' Any failure, including a Nothing word, counts as reserved.
            Return True
        End Try
    End Function
End Module
End Namespace
