''' <summary>
''' Numbers authentication schemes from authBasic at 0 to authAWS at 7.
''' </summary>
Public Enum ActionAuthType
    authBasic
    authDigest
    authProprietary
    authNone
    authNtlm
    authNegotiate
    authOAuth
    authAWS
End Enum
