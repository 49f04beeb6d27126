Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The settings of this server instance that do not travel with the server settings file: the
''' folders, the registration and edition read from the registry, the API addresses and the
''' look-up lists. The host creates one on its data folder and sets it as TGlobals.LocalSettings.
''' </summary>
Public Class clsThinkAutomationLocalSettings

    Private ReadOnly objRegistry As New clsThinkAutomationRegistry
    Private ReadOnly strDataPath As String
    Private strServerSalt As String = ""
    Private lstActionClasses As List(Of String)
    Private lstCountries As List(Of clsCountry)

    ''' <summary>The server settings, as clsSettingsLoader loaded them.</summary>
    Public Property Settings As clsSettings

    ''' <summary>True when the host keeps its message store in PostgreSQL.</summary>
    Public Property DatabaseUsingPostgreSQL As Boolean

    Public ReadOnly Property ChilkatFunctions As New clsChilkatFunctions(Me)
    Public ReadOnly Property PasswordHasher As New clsPasswordHasher

    ''' <summary>DataFolder is where the server keeps its files; it is created when missing.</summary>
    Public Sub New(DataFolder As String)
        strDataPath = AppendSeparator(Path.GetFullPath(DataFolder))
        Directory.CreateDirectory(strDataPath)
        Chilkat.Secrets.LocalStoreFolder = strDataPath
    End Sub

    Private Shared Function AppendSeparator(Folder As String) As String
        If Folder.EndsWith(Path.DirectorySeparatorChar) OrElse Folder.EndsWith(Path.AltDirectorySeparatorChar) Then Return Folder
        Return Folder & Path.DirectorySeparatorChar
    End Function

    Private Function SubFolder(Name As String) As String
        Dim strFolder As String = AppendSeparator(Path.Combine(strDataPath, Name))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

#Region "Folders"
    ''' <summary>The folder of the program, ending with a separator.</summary>
    Public ReadOnly Property ApplicationRoot As String
        Get
            Return AppendSeparator(AppDomain.CurrentDomain.BaseDirectory)
        End Get
    End Property

    Public ReadOnly Property DataPath As String
        Get
            Return strDataPath
        End Get
    End Property

    Public ReadOnly Property TempPath As String
        Get
            Return SubFolder("Temp")
        End Get
    End Property

    Public ReadOnly Property EmbeddedStorePath As String
        Get
            Return SubFolder("EmbeddedStore")
        End Get
    End Property

    ''' <summary>The Tesseract folder under the program folder, or "" when it is not installed.</summary>
    Public ReadOnly Property TesseractRoot As String
        Get
            Dim strFolder As String = AppendSeparator(Path.Combine(ApplicationRoot, "Tesseract"))
            Return If(Directory.Exists(strFolder), strFolder, "")
        End Get
    End Property

    Public ReadOnly Property MetaDataFilePath As String
        Get
            Return $"{strDataPath}MetaData.db"
        End Get
    End Property

    Public ReadOnly Property MetaDataConnectionString As String
        Get
            Return $"Filename={MetaDataFilePath};Password={Settings.MetaDataPassword};Connection=shared"
        End Get
    End Property

    Public ReadOnly Property FreeDiskSpaceLocalBytes As Long
        Get
            Try
                Return New DriveInfo(Path.GetPathRoot(strDataPath)).AvailableFreeSpace
            Catch
                Return 0
            End Try
        End Get
    End Property
#End Region

#Region "Versions"
    ''' <summary>Version of this library.</summary>
    Public ReadOnly Property BuildNumber As String
        Get
            Return GetType(clsThinkAutomationLocalSettings).Assembly.GetName.Version.ToString
        End Get
    End Property

    ''' <summary>Version of the host program.</summary>
    Public ReadOnly Property ApplicationBuildNumber As String
        Get
            Dim objAssembly As Assembly = If(Assembly.GetEntryAssembly, GetType(clsThinkAutomationLocalSettings).Assembly)
            Return objAssembly.GetName.Version.ToString
        End Get
    End Property
#End Region

#Region "Registry and registration"
    ''' <summary>A value of the server's registry key.</summary>
    Public Property Registry(Setting As String) As String
        Get
            Return objRegistry.StringValue(Setting)
        End Get
        Set(value As String)
            objRegistry.StringValue(Setting) = value
        End Set
    End Property

    Public ReadOnly Property RegisteredUser As String
        Get
            Return objRegistry.LicenceStringValue("RegisteredUser")
        End Get
    End Property

    Public ReadOnly Property RegisteredUserEmail As String
        Get
            Return objRegistry.LicenceStringValue("RegisteredEmail")
        End Get
    End Property

    Public ReadOnly Property RegisteredSerialNumber As String
        Get
            Return objRegistry.LicenceStringValue("SerialNumber")
        End Get
    End Property

    Public ReadOnly Property RegisteredUnlockCode As String
        Get
            Return objRegistry.LicenceStringValue("UnlockCode")
        End Get
    End Property

    ''' <summary>The id of this server instance, kept in the registry.</summary>
    Public Property RegisteredInstanceId As String
        Get
            Return objRegistry.StringValue("InstanceId")
        End Get
        Set(value As String)
            objRegistry.StringValue("InstanceId") = value
        End Set
    End Property

    ''' <summary>The registered edition; 0 (none) when no registration is stored.</summary>
    Private ReadOnly Property RegisteredEdition As ThinkAutomationEdition
        Get
            If RegisteredSerialNumber.Length = 0 Then Return 0
            Return CType(objRegistry.LicenceStringValue("Edition").IntFromString, ThinkAutomationEdition)
        End Get
    End Property

    Public ReadOnly Property RegisteredCommunityEdition As Boolean
        Get
            Return RegisteredEdition = ThinkAutomationEdition.Community
        End Get
    End Property

    Public ReadOnly Property RegisteredProEdition As Boolean
        Get
            Return RegisteredEdition = ThinkAutomationEdition.Professional
        End Get
    End Property

    ''' <summary>True when the registered serial belongs to Seldelio Software itself.</summary>
    Public ReadOnly Property RegisteredSerialSeldelioSoftware As Boolean
        Get
            Return RegisteredSerialNumber.Length > 0 AndAlso RegisteredUser.StartsWith("Seldelio Software", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>The footer that Community Edition adds to outgoing mail.</summary>
    Public ReadOnly Property ApplicationCommunityEditionEmailFooter(Optional AsHtml As Boolean = False) As String
        Get
            Const csFooter As String = "Sent by ThinkAutomation Community Edition"
            If AsHtml Then Return $"<p style=""font-size:small;color:#808080"">{csFooter}</p>"
            Return csFooter
        End Get
    End Property
#End Region

#Region "Mail and web addresses"
    Public ReadOnly Property EmailFromAddress As String
        Get
            Return Settings.EmailFromJustAddress
        End Get
    End Property

    Public ReadOnly Property EmailFromAddressWithName As String
        Get
            Return Settings.EmailFromAddress
        End Get
    End Property

    Public ReadOnly Property TwitterAppBearerToken As String
        Get
            Return Settings.TwitterAppBearerToken
        End Get
    End Property

    ''' <summary>The local API of this server, e.g. "https://localhost:9898/api/".</summary>
    Public ReadOnly Property LocalApiURL(Optional SelfSigned As Boolean = False) As String
        Get
            ' A self-signed certificate names no host, so the local API is reached over plain HTTP.
            If SelfSigned Then Return $"http://localhost:{Settings.HTTPInterfacePort}/api/"
            Return $"https://localhost:{Settings.HTTPInterfacePortSSL}/api/"
        End Get
    End Property

    ''' <summary>The public web API, reached through the gateway.</summary>
    Public ReadOnly Property WebApiURL As String
        Get
            Return $"https://{Settings.GatewayHTTPHost}{If(Settings.GatewayHTTPPortSSL = 443, "", $":{Settings.GatewayHTTPPortSSL}")}/api/"
        End Get
    End Property

    ''' <summary>The gateway address that passes requests through to this instance.</summary>
    Public ReadOnly Property WebApiPassThroughURL As String
        Get
            Return $"{WebApiURL}{Settings.ServerUid}/"
        End Get
    End Property

    Public ReadOnly Property WebApiURLValidate(MessageStoreId As String, Submit As Boolean) As String
        Get
            Return $"{WebApiURL}validate?taid={WebApiTaId(MessageStoreId)}&action={If(Submit, "submit", "cancel")}"
        End Get
    End Property

    ''' <summary>An id for the web API: instance, id and a hash of both with the server salt.</summary>
    Public ReadOnly Property WebApiTaId(Id As String, Optional InstanceId As String = "") As String
        Get
            If String.IsNullOrEmpty(InstanceId) Then InstanceId = Settings.ServerUid
            Dim strCode As String = $"{InstanceId}{Id}"
            Return $"{strCode}{PasswordHasher.HashPasswordForUrl(strCode, ServerSalt)}"
        End Get
    End Property

    Public ReadOnly Property ViewMessageTaId(MessageStoreId As String, Optional SolutionId As String = "") As String
        Get
            Return WebApiTaId(MessageStoreId, $"{Settings.ServerUid}{SolutionId}")
        End Get
    End Property

    Public ReadOnly Property MessageStoreViewMessageLocalUrl(MessageStoreId As String) As String
        Get
            Return $"{LocalApiURL(Settings.LocalAPICertDescription = "Self Signed")}viewmessage?id={ViewMessageTaId(MessageStoreId)}"
        End Get
    End Property

    ''' <summary>Salt of this server's URL hashes, made once and kept in the registry.</summary>
    Public ReadOnly Property ServerSalt As String
        Get
            If strServerSalt.Length = 0 Then
                strServerSalt = Registry("ServerSalt")
                If strServerSalt.Length = 0 Then
                    Dim bytSalt(31) As Byte
                    Using rng As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()
                        rng.GetBytes(bytSalt)
                    End Using
                    strServerSalt = Convert.ToBase64String(bytSalt)
                    Registry("ServerSalt") = strServerSalt
                End If
            End If
            Return strServerSalt
        End Get
    End Property
#End Region

#Region "Message store and step classes"
    Public ReadOnly Property MessageFlag(Number As Integer) As clsSettingsMessageStoreFlag
        Get
            Return Settings.MessageStoreFlag(Number)
        End Get
    End Property

    ''' <summary>The class names of all step classes of this library.</summary>
    Public ReadOnly Property ActionClasses As List(Of String)
        Get
            If lstActionClasses Is Nothing Then
                Dim lst As New List(Of String)
                For Each t As Type In GetType(clsThinkAutomationLocalSettings).Assembly.GetTypes
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso t.Name.StartsWith("clsAction") AndAlso t.GetProperty("ActionDescription") IsNot Nothing _
                        AndAlso t.GetProperty("ClassName") IsNot Nothing AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                        Try
                            Dim strName As String = CStr(t.GetProperty("ClassName").GetValue(Activator.CreateInstance(t)))
                            If Not String.IsNullOrEmpty(strName) AndAlso Not lst.Contains(strName) Then lst.Add(strName)
                        Catch
                        End Try
                    End If
                Next
                lst.Sort()
                lstActionClasses = lst
            End If
            Return lstActionClasses
        End Get
    End Property

    ''' <summary>The RGB colour of a step class, one per class group.</summary>
    Public ReadOnly Property ClassColourStyle(ClassName As String) As Integer
        Get
            Dim Palette As Integer() = {&H4E79A7, &HF28E2B, &HE15759, &H76B7B2, &H59A14F, &HEDC948, &HB07AA1, &HFF9DA7, &H9C755F, &HBAB0AC}
            Dim strGroup As String = ""
            Try
                strGroup = CStr((New clsActions).NewObject(ClassName).ClassGroup)
            Catch
            End Try
            Dim intSum As Integer
            For Each c As Char In strGroup.ToLower
                intSum = (intSum + AscW(c)) Mod Palette.Length
            Next
            Return Palette(intSum)
        End Get
    End Property
#End Region

#Region "Look-up lists"
    ''' <summary>Short common words for generated pass phrases.</summary>
    Public ReadOnly Property RandomWordsList As New List(Of String) From {
        "apple", "river", "stone", "cloud", "tiger", "maple", "ocean", "piano", "candle", "garden", "silver", "rocket", "forest",
        "window", "bridge", "castle", "dragon", "falcon", "harbor", "island", "jacket", "kettle", "lemon", "meadow", "nickel",
        "orange", "pepper", "quartz", "rabbit", "saddle", "tunnel", "valley", "walnut", "yellow", "zebra", "anchor", "basket",
        "cactus", "desert", "engine", "feather", "glacier", "hammer", "igloo", "jungle", "ladder", "mirror", "needle", "oyster",
        "pencil", "ribbon", "shadow", "ticket", "velvet", "wizard", "bottle", "copper", "dolphin", "empire", "forge", "granite",
        "helmet", "lantern", "magnet", "nectar", "orchid", "planet", "rainbow", "sunset", "thunder", "violet", "willow"}

    ''' <summary>
    ''' The country named by Text (English name or three-letter ISO code); with InText, the first
    ''' country whose name appears in Text as whole words. Nothing when none.
    ''' </summary>
    Public ReadOnly Property CountryInfo(Text As String, Optional InText As Boolean = False) As clsCountry
        Get
            If String.IsNullOrWhiteSpace(Text) Then Return Nothing
            Dim strText As String = Text.Trim
            For Each c As clsCountry In Countries
                If InText Then
                    If ContainsWords(strText, c.Name) Then Return c
                ElseIf String.Equals(strText, c.Name, StringComparison.OrdinalIgnoreCase) OrElse strText = c.iso3166alpha3 Then
                    Return c
                End If
            Next
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property Countries As List(Of clsCountry)
        Get
            If lstCountries Is Nothing Then
                Dim lst As New List(Of clsCountry)
                For Each ci As Globalization.CultureInfo In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)
                    Try
                        Dim ri As New Globalization.RegionInfo(ci.Name)
                        If lst.Any(Function(x) x.iso3166alpha = ri.TwoLetterISORegionName) Then Continue For
                        lst.Add(New clsCountry With {.Name = ri.EnglishName.ToLower, .iso3166alpha = ri.TwoLetterISORegionName,
                                .iso3166alpha3 = ri.ThreeLetterISORegionName, .currencycode = ri.ISOCurrencySymbol,
                                .currencyname = ri.CurrencyEnglishName})
                    Catch
                    End Try
                Next
                lstCountries = lst
            End If
            Return lstCountries
        End Get
    End Property

    ''' <summary>A US state by name or two-letter code (Name is the state, Value its code).</summary>
    Public ReadOnly Property USState(Text As String, Optional InText As Boolean = False) As clsKeyValuePair
        Get
            If String.IsNullOrWhiteSpace(Text) Then Return Nothing
            Dim strText As String = Text.Trim
            For Each s As clsKeyValuePair In USStates
                If InText Then
                    ' Codes such as IN, OR and ME are words too, so in running text only upper-case codes count.
                    If ContainsWords(strText, s.Name) OrElse Regex.IsMatch(strText, $"\b{s.Value}\b") Then Return s
                ElseIf String.Equals(strText, s.Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(strText, s.Value, StringComparison.OrdinalIgnoreCase) Then
                    Return s
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>A county of the United Kingdom (Name is the county, Value its nation).</summary>
    Public ReadOnly Property UKCountyInfo(Text As String) As clsKeyValuePair
        Get
            If String.IsNullOrWhiteSpace(Text) Then Return Nothing
            Dim strText As String = Text.Trim
            For Each Nation As KeyValuePair(Of String, String()) In UKCounties
                For Each County As String In Nation.Value
                    If String.Equals(strText, County, StringComparison.OrdinalIgnoreCase) Then Return New clsKeyValuePair(County, Nation.Key)
                Next
            Next
            Return Nothing
        End Get
    End Property

    Private Shared Function ContainsWords(Text As String, Words As String) As Boolean
        Return Regex.IsMatch(Text, $"\b{Regex.Escape(Words)}\b", RegexOptions.IgnoreCase)
    End Function

    Friend Shared ReadOnly USStates As New List(Of clsKeyValuePair) From {
        New clsKeyValuePair("Alabama", "AL"), New clsKeyValuePair("Alaska", "AK"), New clsKeyValuePair("Arizona", "AZ"),
        New clsKeyValuePair("Arkansas", "AR"), New clsKeyValuePair("California", "CA"), New clsKeyValuePair("Colorado", "CO"),
        New clsKeyValuePair("Connecticut", "CT"), New clsKeyValuePair("Delaware", "DE"), New clsKeyValuePair("District of Columbia", "DC"),
        New clsKeyValuePair("Florida", "FL"), New clsKeyValuePair("Georgia", "GA"), New clsKeyValuePair("Hawaii", "HI"),
        New clsKeyValuePair("Idaho", "ID"), New clsKeyValuePair("Illinois", "IL"), New clsKeyValuePair("Indiana", "IN"),
        New clsKeyValuePair("Iowa", "IA"), New clsKeyValuePair("Kansas", "KS"), New clsKeyValuePair("Kentucky", "KY"),
        New clsKeyValuePair("Louisiana", "LA"), New clsKeyValuePair("Maine", "ME"), New clsKeyValuePair("Maryland", "MD"),
        New clsKeyValuePair("Massachusetts", "MA"), New clsKeyValuePair("Michigan", "MI"), New clsKeyValuePair("Minnesota", "MN"),
        New clsKeyValuePair("Mississippi", "MS"), New clsKeyValuePair("Missouri", "MO"), New clsKeyValuePair("Montana", "MT"),
        New clsKeyValuePair("Nebraska", "NE"), New clsKeyValuePair("Nevada", "NV"), New clsKeyValuePair("New Hampshire", "NH"),
        New clsKeyValuePair("New Jersey", "NJ"), New clsKeyValuePair("New Mexico", "NM"), New clsKeyValuePair("New York", "NY"),
        New clsKeyValuePair("North Carolina", "NC"), New clsKeyValuePair("North Dakota", "ND"), New clsKeyValuePair("Ohio", "OH"),
        New clsKeyValuePair("Oklahoma", "OK"), New clsKeyValuePair("Oregon", "OR"), New clsKeyValuePair("Pennsylvania", "PA"),
        New clsKeyValuePair("Puerto Rico", "PR"), New clsKeyValuePair("Rhode Island", "RI"), New clsKeyValuePair("South Carolina", "SC"),
        New clsKeyValuePair("South Dakota", "SD"), New clsKeyValuePair("Tennessee", "TN"), New clsKeyValuePair("Texas", "TX"),
        New clsKeyValuePair("Utah", "UT"), New clsKeyValuePair("Vermont", "VT"), New clsKeyValuePair("Virginia", "VA"),
        New clsKeyValuePair("Washington", "WA"), New clsKeyValuePair("West Virginia", "WV"), New clsKeyValuePair("Wisconsin", "WI"),
        New clsKeyValuePair("Wyoming", "WY")}

    Private Shared ReadOnly UKCounties As New Dictionary(Of String, String()) From {
        {"England", {"Bedfordshire", "Berkshire", "Bristol", "Buckinghamshire", "Cambridgeshire", "Cheshire", "City of London",
            "Cornwall", "Cumbria", "Derbyshire", "Devon", "Dorset", "Durham", "East Riding of Yorkshire", "East Sussex", "Essex",
            "Gloucestershire", "Greater London", "Greater Manchester", "Hampshire", "Herefordshire", "Hertfordshire",
            "Isle of Wight", "Kent", "Lancashire", "Leicestershire", "Lincolnshire", "Merseyside", "Norfolk", "North Yorkshire",
            "Northamptonshire", "Northumberland", "Nottinghamshire", "Oxfordshire", "Rutland", "Shropshire", "Somerset",
            "South Yorkshire", "Staffordshire", "Suffolk", "Surrey", "Tyne and Wear", "Warwickshire", "West Midlands",
            "West Sussex", "West Yorkshire", "Wiltshire", "Worcestershire", "Middlesex"}},
        {"Scotland", {"Aberdeenshire", "Angus", "Argyll and Bute", "Ayrshire", "Clackmannanshire", "Dumfries and Galloway",
            "Dunbartonshire", "East Lothian", "Fife", "Highland", "Inverclyde", "Lanarkshire", "Midlothian", "Moray",
            "Orkney", "Perth and Kinross", "Renfrewshire", "Scottish Borders", "Shetland", "Stirlingshire", "West Lothian"}},
        {"Wales", {"Anglesey", "Blaenau Gwent", "Bridgend", "Caerphilly", "Cardiff", "Carmarthenshire", "Ceredigion", "Conwy",
            "Denbighshire", "Flintshire", "Gwynedd", "Merthyr Tydfil", "Monmouthshire", "Neath Port Talbot", "Newport",
            "Pembrokeshire", "Powys", "Rhondda Cynon Taf", "Swansea", "Torfaen", "Vale of Glamorgan", "Wrexham"}},
        {"Northern Ireland", {"Antrim", "Armagh", "Down", "Fermanagh", "Londonderry", "Tyrone"}}}
#End Region

End Class
