''' <summary>
''' Values run TextType 1 to TimeType 7; zero matches no member.
''' </summary>
Public Enum TableDataDataType
    TextType = 1
    IntegerType
    DecimalType
    BooleanType
    DateType
    MemoType
    TimeType
End Enum
