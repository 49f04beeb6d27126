''' <summary>
''' The ChangeCase setting of an extracted field; 0 leaves the case as it is.
''' </summary>
Public Enum eTextCase
    NoChange
    Upper
    Lower
    Proper
End Enum
