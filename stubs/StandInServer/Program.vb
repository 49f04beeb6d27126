' Runs the stand-in web server (StandInServer.vb) as a program: StandInServer [port] [data folder]
' [mail folder]. Prints the address and the host map setting, then serves until Enter is pressed.
Namespace StandIn

    Module Program

        Sub Main(args As String())
            Dim port = If(args.Length > 0, Integer.Parse(args(0)), 0)
            Using server As New StandInServer(If(args.Length > 1, args(1), Nothing), If(args.Length > 2, args(2), Nothing))
                server.Start(port)
                Console.WriteLine($"Stand-in server on {server.BaseUrl} (data {server.DataFolder}, mail {server.MailFolder})")
                Console.WriteLine($"CHILKAT_HOSTMAP={server.HostMapSetting(KnownHosts)}")
                Console.WriteLine($"https_proxy={server.BaseUrl}")
                Console.ReadLine()
            End Using
        End Sub

        ' The fixed hosts the library names (for an account-specific host, add its own entry).
        ReadOnly KnownHosts As String() = {"api.openai.com", "api.x.ai", "generativelanguage.googleapis.com", "login.microsoftonline.com",
            "graph.microsoft.com", "api.twitter.com", "api.nuget.org", "api.sendgrid.com", "api.vendor.example"}

    End Module

End Namespace
