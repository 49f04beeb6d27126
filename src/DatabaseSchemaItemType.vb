''' <summary>
''' Distinguishes database schema items as either Table, 0, or View, 1.
''' </summary>
Public Enum DatabaseSchemaItemType
    Table
    View
End Enum
