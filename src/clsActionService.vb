''' <summary>
''' Settings for a Windows service action: the service, a command number, an optional custom control
''' code and where to put the status. ActionDescription turns the command number into a verb through
''' ControlServiceTypeName and joins it with the service name and the status target. ToString
''' serializes the settings to JSON.
''' </summary>
Public Class clsActionService
    Public Property _id As String
    Public Property ClassName As String = "Service"
    Public Property ClassDesc As String = "Control A Windows Service"
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public Property ClassGroup As String = "System"
    Public Property ControlServiceName As String = ""
    Public Property ControlServiceControl As Integer
    Public Property ControlServiceControlCode As Integer
    Public Property AssignServiceStatusTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public ReadOnly Property ActionDescription As String
        Get
            ' If building the text throws, On Error Resume Next moves past the Return statement,
            ' so the property gives back Nothing instead of raising the error.
            On Error Resume Next

            Return TGlobals.MarkUp(ControlServiceTypeName, TGlobals.Theme.SyntaxColor.Param1, False) &
                TGlobals.MarkUp(ControlServiceName, TGlobals.Theme.SyntaxColor.Param2, False) &
                TGlobals.MarkUpAssignTo(AssignServiceStatusTo, "Assign Status To")

        End Get

    End Property

    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public ReadOnly Property ControlServiceTypeName As String
        Get
            ' Command 5 is the only one that uses ControlServiceControlCode; for example, code 128
            ' reads "Send Control 128 To". Numbers outside 0 to 6 give an empty verb.
            Select Case ControlServiceControl
                Case 0
                    Return "Start"
                Case 1
                    Return "Stop"
                Case 2
                    Return "Pause"
                Case 3
                    Return "Continue"
                Case 4
                    Return "Restart"
                Case 5
                    Return "Send Control " & ControlServiceControlCode.ToString & " To"
                Case 6
                    Return "Get Status"
                Case Else
                    Return ""
            End Select
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
