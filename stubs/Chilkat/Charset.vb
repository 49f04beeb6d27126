' Stand-in for Chilkat's Charset (Chilkat .NET is not served here): entity encoding and HTML decoding on the
' framework. UnlockComponent takes no code: it returns False and the class works without it.
Imports System.Globalization
Imports System.Net

Namespace Chilkat

    Public Class Charset
        Public Function UnlockComponent(UnlockCode As String) As Boolean
            Return False
        End Function

        ''' <summary>Characters outside US-ASCII as hex character references, e.g. "é" as "&amp;#xE9;".</summary>
        Public Function EntityEncodeHex(InStr As String) As String
            If InStr Is Nothing Then Return Nothing
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            Do While i < InStr.Length
                Dim cp As Integer = Char.ConvertToUtf32(InStr, i)
                If cp > 127 Then
                    sb.Append("&#x").Append(cp.ToString("X", CultureInfo.InvariantCulture)).Append(";"c)
                Else
                    sb.Append(InStr(i))
                End If
                i += If(cp > &HFFFF, 2, 1)
            Loop
            Return sb.ToString
        End Function

        ''' <summary>Named and numeric HTML entities decoded to characters.</summary>
        Public Function HtmlDecodeToStr(InStr As String) As String
            If InStr Is Nothing Then Return Nothing
            Return WebUtility.HtmlDecode(InStr)
        End Function
    End Class

End Namespace
