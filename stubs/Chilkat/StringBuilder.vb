' Stand-in for Chilkat's StringBuilder (Chilkat .NET is not served here): a text buffer on the framework's
' System.Text.StringBuilder, passed to other Chilkat classes to receive or hand over text.
Namespace Chilkat

    Public Class StringBuilder
        Private ReadOnly Buffer As New System.Text.StringBuilder

        Public Function GetAsString() As String
            Return Buffer.ToString
        End Function

        Public Function SetString(Value As String) As Boolean
            Buffer.Clear()
            Buffer.Append(Value)
            Return True
        End Function
    End Class

End Namespace
