' Not a Chilkat class: the host map of the network stand-ins (Http, Rest/Socket, OAuth2, Secrets).
' The run's environment variable CHILKAT_HOSTMAP holds either the path of a map file or the map
' itself: entries "host=127.0.0.1:port", one a line or separated by ";", "#" starts a comment.
' A mapped host is reached at that address over plain HTTP; without a map (or for a host the map
' does not name) requests go where the code says.
Imports System.IO

Namespace Chilkat

    Friend Module HostMap

        Friend Const Variable As String = "CHILKAT_HOSTMAP"

        ' Replaces host, port and ssl by the map's target for the host; True when the host is mapped.
        Friend Function Map(ByRef host As String, ByRef port As Integer, ByRef ssl As Boolean) As Boolean
            If String.IsNullOrEmpty(host) Then Return False
            Dim setting = Environment.GetEnvironmentVariable(Variable)
            If String.IsNullOrWhiteSpace(setting) Then Return False
            Dim text = setting
            If File.Exists(setting) Then text = File.ReadAllText(setting)
            For Each entry In text.Split({vbCr, vbLf, ";"}, StringSplitOptions.RemoveEmptyEntries)
                Dim line = entry
                Dim hash = line.IndexOf("#"c)
                If hash >= 0 Then line = line.Substring(0, hash)
                Dim eq = line.IndexOf("="c)
                If eq <= 0 Then Continue For
                If Not String.Equals(line.Substring(0, eq).Trim(), host, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim target = line.Substring(eq + 1).Trim()
                Dim colon = target.LastIndexOf(":"c)
                Dim targetPort As Integer
                If colon <= 0 OrElse Not Integer.TryParse(target.Substring(colon + 1), targetPort) Then Continue For
                host = target.Substring(0, colon)
                port = targetPort
                ssl = False
                Return True
            Next
            Return False
        End Function

        ' The URL with its host, port and scheme replaced by the map's target, else unchanged.
        Friend Function MapUrl(url As String) As String
            Dim u As Uri = Nothing
            If Not Uri.TryCreate(url, UriKind.Absolute, u) Then Return url
            Dim host = u.Host, port = u.Port, ssl = u.Scheme = Uri.UriSchemeHttps
            If Not Map(host, port, ssl) Then Return url
            Return New UriBuilder(u) With {.Scheme = Uri.UriSchemeHttp, .Host = host, .Port = port}.Uri.AbsoluteUri
        End Function

    End Module

End Namespace
