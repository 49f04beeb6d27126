' Stand-in for Chilkat's Crypt2 (Chilkat .NET is not served here). src/ only declares a field of this
' type and calls none of its members, so the class is empty.
Namespace Chilkat

    Public Class Crypt2
    End Class

End Namespace
