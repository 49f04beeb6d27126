' Stand-in for the vendor's licence and usage service (product/getinstance, product/receiveinstance,
' addmessage, and the CONNECT tunnels that the framework's HttpClient opens through a run's https_proxy
' setting towards the fixed fallback address): it registers nothing and always refuses, 403 Forbidden.
Namespace StandIn

    Friend Class LicenceService
        Inherits Service

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If x.Method <> "CONNECT" AndAlso Not (x.Path.StartsWith("/product/", StringComparison.OrdinalIgnoreCase) OrElse x.Path.Equals("/addmessage", StringComparison.OrdinalIgnoreCase)) Then Return False
            x.Reply(403, "Refused: this service registers no instance and accepts no usage.", "text/plain; charset=utf-8")
            Return True
        End Function
    End Class

End Namespace
