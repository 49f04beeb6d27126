' Describes one action that sets the logging level: the constructor fills in a fixed name,
' description and group, a default level of 1 and a fresh key. ToString serializes it to JSON,
' while ClassGroup and the rendered ActionDescription are left out of both JSON and LiteDB
' storage.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionLogLevel
#Region "Properties"
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String
    Public Property LoggingLevel As Integer
#End Region

    Sub New()
        ClassName = "LogLevel"
        ClassDesc = "Set Logging Level"
        ClassGroup = "General"
        LoggingLevel = 1
        _id = UniqueKey()
    End Sub

#Region "Ouput"

    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strLogLevel As String = ""
            ' Levels outside 0 to 3 match no case and leave the label empty, so only the "To"
            ' prefix carries text.
            Select Case LoggingLevel
                Case 0
                    strLogLevel = "Errors Only"
                Case 1
                    strLogLevel = "Default"
                Case 2
                    strLogLevel = "Detailed"
                Case 3
                    strLogLevel = "Debug"
            End Select

            Return MarkUp("To", "", False) & MarkUpUnQuoted(strLogLevel, Theme.SyntaxColor.Param1, False)
        End Get
    End Property


#End Region

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
