''' <summary>
''' Hold a validation ID and its request record
''' </summary>
Public Class clsDBValidationTemp

    Public Sub New(ThisMessageValidationRequest As clsQueuedMessageValidationRequest)
        ' Each record gets a fresh key, copies the ids from the request and captures the whole
        ' request as JSON text at this moment, so later changes to the request are not reflected
        ' here.
        _id = UniqueKey
        MessageStoreId = ThisMessageValidationRequest.MessageStoreId
        AutomationId = ThisMessageValidationRequest.AutomationId
        ValidateActionId = ThisMessageValidationRequest.ActionId
        ValidateJson = ThisMessageValidationRequest.ToString
        Dated = Now
    End Sub
    Public Property _id As String
    Public Property MessageStoreId As String
    Public Property AutomationId As String
    Public Property Dated As Date
    Public Property ValidateActionId As String
    Public Property ValidateJson As String
    ''' <summary>
    ''' Stays empty until results are stored; Dated above uses local time, not UTC.
    ''' </summary>
    Public Property ValidateJsonResults As String = ""
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
