''' <summary>
''' Numbers editions from Standard 1 to Starter 4; zero matches no member.
''' </summary>
Public Enum ThinkAutomationEdition
    Standard = 1
    Professional
    Community
    Starter
End Enum
