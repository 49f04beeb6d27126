''' <summary>
''' Holds one index's name, type, uniqueness flag and comma-separated column names.
''' </summary>
Public Class clsDatabaseSchemaIndex
    Public Property Name As String = ""
    Public Property IndexType As String = ""
    Public Property Unique As Boolean
    Public Property ColumnNames As String = ""
End Class
