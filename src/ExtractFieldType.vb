''' <summary>
''' Numbers field types 0 to 11, TypeString first and TypeDouble last.
''' </summary>
Public Enum ExtractFieldType
    TypeString
    TypeNumeric
    TypeDate
    TypeTime
    TypeDateTime
    TypeText
    TypeInteger
    TypeDecimal
    TypeBoolean
    TypeSmallInt
    TypeSingle
    TypeDouble
End Enum
