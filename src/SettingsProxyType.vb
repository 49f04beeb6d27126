''' <summary>
''' Numbers proxy modes: None 0, then Tunnelling, Socks4, Socks5, Windows 4.
''' </summary>
Public Enum SettingsProxyType
    None
    Tunnelling
    Socks4
    Socks5
    Windows
End Enum
