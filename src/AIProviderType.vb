''' <summary>
''' Names AI provider choices as integer constants, OpenAI 0 through Gemini 4.
''' </summary>
Public Enum AIProviderType
    OpenAI
    Optima
    Grok
    Azure
    Gemini
End Enum
