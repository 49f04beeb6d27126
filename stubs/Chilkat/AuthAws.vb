' Stand-in for Chilkat's AuthAws (Chilkat .NET is not served here): AWS Signature Version 4 for
' the requests Rest sends.
Imports System.Security.Cryptography
Imports System.Text

Namespace Chilkat

    Public Class AuthAws
        Public Property AccessKey As String = ""
        Public Property SecretKey As String = ""
        Public Property Region As String = "us-east-1"
        Public Property ServiceName As String = ""

        Private Shared Function Hex(data As Byte()) As String
            Return BitConverter.ToString(data).Replace("-", "").ToLowerInvariant()
        End Function

        Private Shared Function Sha256Hex(data As Byte()) As String
            Using sha = SHA256.Create()
                Return Hex(sha.ComputeHash(data))
            End Using
        End Function

        Private Shared Function HmacSha256(key As Byte(), text As String) As Byte()
            Using h As New HMACSHA256(key)
                Return h.ComputeHash(Encoding.UTF8.GetBytes(text))
            End Using
        End Function

        Private Shared Function Rfc3986(value As String) As String
            Return Uri.EscapeDataString(value)
        End Function

        ' The headers (x-amz-date, x-amz-content-sha256, Authorization) that sign the request.
        ' headers holds the request's other headers; host and content-type among them are signed.
        Friend Function Sign(method As String, url As Uri, headers As IDictionary(Of String, String), payload As Byte(), now As DateTime) As Dictionary(Of String, String)
            Dim amzDate = now.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'")
            Dim dateStamp = amzDate.Substring(0, 8)
            Dim payloadHash = Sha256Hex(If(payload, New Byte() {}))
            Dim result As New Dictionary(Of String, String) From {{"x-amz-date", amzDate}, {"x-amz-content-sha256", payloadHash}}

            Dim signed As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
            signed("host") = If(url.IsDefaultPort, url.Host, $"{url.Host}:{url.Port}")
            For Each h In headers
                Dim name = h.Key.ToLowerInvariant()
                If name = "content-type" OrElse name.StartsWith("x-amz-") Then signed(name) = h.Value.Trim()
            Next
            For Each h In result
                signed(h.Key) = h.Value
            Next

            Dim query = url.Query.TrimStart("?"c)
            Dim pairs = query.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(
                Function(p)
                    Dim i = p.IndexOf("="c)
                    Dim k = Uri.UnescapeDataString(If(i >= 0, p.Substring(0, i), p))
                    Dim v = Uri.UnescapeDataString(If(i >= 0, p.Substring(i + 1), ""))
                    Return Rfc3986(k) & "=" & Rfc3986(v)
                End Function).OrderBy(Function(p) p, StringComparer.Ordinal)
            Dim canonicalRequest = String.Join(vbLf, {
                method.ToUpperInvariant(),
                If(url.AbsolutePath.Length = 0, "/", url.AbsolutePath),
                String.Join("&", pairs),
                String.Concat(signed.Select(Function(h) $"{h.Key}:{h.Value}{vbLf}")),
                String.Join(";", signed.Keys),
                payloadHash})
            Dim scope = $"{dateStamp}/{Region}/{ServiceName}/aws4_request"
            Dim toSign = $"AWS4-HMAC-SHA256{vbLf}{amzDate}{vbLf}{scope}{vbLf}{Sha256Hex(Encoding.UTF8.GetBytes(canonicalRequest))}"
            Dim key = HmacSha256(Encoding.UTF8.GetBytes("AWS4" & SecretKey), dateStamp)
            key = HmacSha256(key, Region)
            key = HmacSha256(key, ServiceName)
            key = HmacSha256(key, "aws4_request")
            Dim signature = Hex(HmacSha256(key, toSign))
            result("Authorization") = $"AWS4-HMAC-SHA256 Credential={AccessKey}/{scope}, SignedHeaders={String.Join(";", signed.Keys)}, Signature={signature}"
            Return result
        End Function
    End Class

End Namespace
