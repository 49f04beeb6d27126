' Stand-in for AWS Secrets Manager's JSON API (POST / with X-Amz-Target secretsmanager.{action}):
' CreateSecret, PutSecretValue, GetSecretValue and DeleteSecret on one store kept in memory for the
' life of the server. Each request must carry an AWS Signature Version 4, checked here against the
' key pairs of directory.json ({"awsKeys":[{"accessKeyId","secretAccessKey"}]}).
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class SecretsManager
        Inherits Service

        Private ReadOnly server As StandInServer
        Private ReadOnly secrets As New ConcurrentDictionary(Of String, String)
        Private Shared ReadOnly AwsAuthorization As New Regex("^AWS4-HMAC-SHA256 Credential=([^/]+)/([^,]+), *SignedHeaders=([^,]+), *Signature=([0-9a-f]+)$")

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            Dim target = x.Header("X-Amz-Target")
            If x.Method <> "POST" OrElse Not target.StartsWith("secretsmanager.", StringComparison.Ordinal) Then Return False
            Dim problem = SignatureProblem(x)
            If problem IsNot Nothing Then Return Fail(x, If(problem.Item1 = "IncompleteSignatureException", 400, 403), problem.Item1, problem.Item2)
            Dim name = CStr(If(x.Json("SecretId"), x.Json("Name")))
            If String.IsNullOrEmpty(name) Then Return Fail(x, 400, "InvalidParameterException", "The secret id is missing.")
            Dim value As String = Nothing
            Dim arn = $"arn:aws:secretsmanager:us-east-1:000000000000:secret:{name}"
            Select Case target.Substring("secretsmanager.".Length)
                Case "CreateSecret"
                    If Not secrets.TryAdd(name, If(CStr(x.Json("SecretString")), "")) Then Return Fail(x, 400, "ResourceExistsException", $"The operation failed because the secret {name} already exists.")
                    x.Reply(200, New JObject From {{"ARN", arn}, {"Name", name}, {"VersionId", Guid.NewGuid().ToString()}})
                Case "PutSecretValue"
                    If Not secrets.ContainsKey(name) Then Return NotFound(x)
                    secrets(name) = If(CStr(x.Json("SecretString")), "")
                    x.Reply(200, New JObject From {{"ARN", arn}, {"Name", name}, {"VersionId", Guid.NewGuid().ToString()}})
                Case "GetSecretValue"
                    If Not secrets.TryGetValue(name, value) Then Return NotFound(x)
                    x.Reply(200, New JObject From {{"ARN", arn}, {"Name", name}, {"SecretString", value}, {"CreatedDate", DateTimeOffset.UtcNow.ToUnixTimeSeconds()}})
                Case "DeleteSecret"
                    If Not secrets.TryRemove(name, value) Then Return NotFound(x)
                    x.Reply(200, New JObject From {{"ARN", arn}, {"Name", name}, {"DeletionDate", DateTimeOffset.UtcNow.ToUnixTimeSeconds()}})
                Case Else
                    Return Fail(x, 400, "InvalidAction", $"The action {target} is not valid for this web service.")
            End Select
            Return True
        End Function

        ' Nothing when the request's signature is right, else the error code and message.
        Private Function SignatureProblem(x As Exchange) As Tuple(Of String, String)
            Dim m = AwsAuthorization.Match(x.Header("Authorization"))
            Dim amzDate = x.Header("X-Amz-Date")
            If Not m.Success OrElse amzDate.Length < 8 Then Return Tuple.Create("IncompleteSignatureException", "Authorization header requires Credential, SignedHeaders and Signature, and X-Amz-Date must be present.")
            Dim scope = m.Groups(2).Value
            Dim key = TryCast(server.ReadData("directory.json"), JObject)?("awsKeys")?.FirstOrDefault(Function(k) CStr(k("accessKeyId")) = m.Groups(1).Value)
            If key Is Nothing Then Return Tuple.Create("UnrecognizedClientException", "The security token included in the request is invalid.")
            Dim scopeParts = scope.Split("/"c)
            If scopeParts.Length <> 4 OrElse scopeParts(0) <> amzDate.Substring(0, 8) OrElse scopeParts(3) <> "aws4_request" Then Return Tuple.Create("InvalidSignatureException", "Credential should be scoped to a valid date, region and service: " & scope)

            Dim rawPath = x.Target.Split("?"c)(0)
            Dim rawQuery = If(x.Target.Contains("?"), x.Target.Substring(x.Target.IndexOf("?"c) + 1), "")
            Dim query = rawQuery.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(
                Function(p) String.Join("=", p.Split({"="c}, 2).Select(Function(s) Uri.EscapeDataString(Uri.UnescapeDataString(s))))).OrderBy(Function(p) p, StringComparer.Ordinal)
            Dim signedHeaders = m.Groups(3).Value
            Dim canonicalHeaders = String.Concat(signedHeaders.Split(";"c).Select(Function(h) $"{h}:{Regex.Replace(x.Header(h).Trim(), " +", " ")}{vbLf}"))
            Dim canonical = String.Join(vbLf, {"POST", rawPath, String.Join("&", query), canonicalHeaders, signedHeaders, Hex(SHA256.Create().ComputeHash(x.Body))})
            Dim toSign = String.Join(vbLf, {"AWS4-HMAC-SHA256", amzDate, scope, Hex(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(canonical)))})
            Dim signingKey = Encoding.UTF8.GetBytes("AWS4" & CStr(key("secretAccessKey")))
            For Each part In scopeParts
                signingKey = New HMACSHA256(signingKey).ComputeHash(Encoding.UTF8.GetBytes(part))
            Next
            If Hex(New HMACSHA256(signingKey).ComputeHash(Encoding.UTF8.GetBytes(toSign))) <> m.Groups(4).Value Then
                Return Tuple.Create("InvalidSignatureException", "The request signature we calculated does not match the signature you provided. Check your AWS Secret Access Key and signing method.")
            End If
            Return Nothing
        End Function

        Private Shared Function Hex(bytes As Byte()) As String
            Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
        End Function

        Private Shared Function NotFound(x As Exchange) As Boolean
            Return Fail(x, 400, "ResourceNotFoundException", "Secrets Manager can't find the specified secret.")
        End Function

        Private Shared Function Fail(x As Exchange, status As Integer, type As String, message As String) As Boolean
            x.Reply(status, New JObject From {{"__type", type}, {"message", message}})
            Return True
        End Function
    End Class

End Namespace
