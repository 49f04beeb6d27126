Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation

' Starts the library as a host does: local settings on a data folder, then the server settings
' through clsSettingsLoader (the first run writes ServerSettings.json), and prints a few of them.
' An optional message file (.eml) is read into a clsMessage as the server does with a new message.
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: ThinkAutomationExample <data folder> [message.eml]")
            Return 1
        End If

        Dim Local As New clsThinkAutomationLocalSettings(args(0))
        TGlobals.LocalSettings = Local
        Dim Loader As New clsSettingsLoader(Local)
        Local.Settings = Loader.Load
        If Local.Settings Is Nothing Then
            Console.Error.WriteLine("The server settings could not be loaded.")
            Return 2
        End If

        Console.WriteLine($"Settings file:       {Loader.SettingsFile}")
        Console.WriteLine($"Server id:           {Local.Settings.ServerUid}")
        Console.WriteLine($"Default user:        {Local.Settings.DefaultUserName}")
        Console.WriteLine($"Allowed addresses:   {Local.Settings.WhiteListIPAddresses}")
        Console.WriteLine($"Maintenance times:   {Local.Settings.DailyMaintenanceTime}")
        Console.WriteLine($"Registered edition:  {If(Local.RegisteredProEdition, "Professional", If(Local.RegisteredCommunityEdition, "Community", "none (unregistered)"))}")

        If args.Length > 1 Then
            If Not IO.File.Exists(args(1)) Then
                Console.Error.WriteLine($"Message file not found: {args(1)}")
                Return 3
            End If
            Dim Message As New clsMessage(Nothing, New clsAutomation)
            Message.Mime = IO.File.ReadAllText(args(1))
            Console.WriteLine($"Message from:        {Message.From.FirstFull}")
            Console.WriteLine($"Subject:             {Message.Subject}")
            Console.WriteLine("Plain-text body:")
            Console.WriteLine(Message.BodyPlainText)
        End If
        Return 0
    End Function

End Module
