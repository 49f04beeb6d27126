''' <summary>
''' Stored in the database
''' </summary>
Public Class clsDBVariable
    Property _id As String
    Property ParentId As String
    Property NodeName As String
    Property Name As String
    ''' <summary>
    ''' Used as marker so we can delete historic values, but keep last one
    ''' </summary>
    Property Dated As Date
    Property DataType As Integer
    Property Value As String
    ''' <summary>
    ''' Builds a database record from a persisted variable. Each instance gets a new UniqueKey _id
    ''' and a UTC Dated stamp, which is the marker used to tell historic values from the latest.
    ''' </summary>
    Sub New(ThisVariable As clsServerPersistedVariable)
        Dated = DateAndTime.Now.ToUniversalTime
        _id = UniqueKey
        DataType = ThisVariable.DataType
        Dated = DateAndTime.Now.ToUniversalTime
        Name = ThisVariable.Name
        NodeName = ThisVariable.NodeName
        ParentId = ThisVariable.ParentId
        Value = ThisVariable.VariableValue
    End Sub
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
