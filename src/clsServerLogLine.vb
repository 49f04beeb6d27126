' Holds one server log entry and formats it either as JSON or as a single text line, marking
' SystemError entries with a leading asterisk.
Imports Newtonsoft.Json
Imports System.Management.Automation

Public Class clsServerLogLine
#Region "Public Properties"
    Public Property Source() As String = ""
    ''' <summary>
    ''' Defaults to the local time when the entry is constructed.
    ''' </summary>
    Public Property Dated() As Date = Now
    Public Property Level() As intServerEventLogLevel
#End Region

#Region "Private Variables"
    Private strMessage As String = ""
#End Region

#Region "Public Properties"
    Public Property Message() As String
        Get
            Message = strMessage
        End Get
        Set(value As String)
            strMessage = value.TrimBlanks

        End Set
    End Property
#End Region

#Region "Public ReadOnly Property"
    Public ReadOnly Property MessageWithErrorStar() As String
        Get
            ' Only the SystemError level gets the asterisk; this property is not JsonIgnore'd, so
            ' the JSON carries it too.
            If Level = intServerEventLogLevel.SystemError Then
                MessageWithErrorStar = $"*{strMessage}"
            Else
                MessageWithErrorStar = strMessage
            End If
        End Get
    End Property
    <JsonIgnore()>
    Public ReadOnly Property LineText() As String
        Get
            ' Builds date:time, then "Source:" only when Source is non-empty, then the message.
            ' For example, Source "Backup", Level SystemError and Message "failed" give
            ' "<date>:<time> Backup:*failed".
            LineText = $"{Dated.DateStringSQLFormat}:{Dated.TimeStringSQLFormat} {IIf(Source.Length > 0, Source & ":", "")}{MessageWithErrorStar}"
        End Get
    End Property

#End Region

#Region "Public Overrides Function ToString()"
    Public Overrides Function ToString() As String
        Return [JsonConvert].SerializeObject(Me, Formatting.None)
    End Function

#End Region
End Class
