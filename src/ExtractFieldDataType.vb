''' <summary>
''' Numbers field data types 0 to 11, ordered exactly like ExtractFieldType's members.
''' </summary>
Public Enum ExtractFieldDataType
    DataTypeString
    DataTypeNumber
    DataTypeDate
    DataTypeTime
    DataTypeDateTime
    DataTypeText
    DataTypeInteger
    DataTypeDecimal
    DataTypeBoolean
    DataTypeSmallInt
    DataTypeSingle
    DataTypeDouble
End Enum
