' Describes when an action should run. ScheduleType 0, 1 and 2 mean a delay of After minutes,
' hours or days, and 10 means the fixed moment ExecuteOn, compared against the current UTC time.
' Enabled gates both Description and Header, which turn these settings into display text and a
' SQL-format timestamp. The computed members are kept out of JSON and LiteDB.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionScheduledExecution

    ''' <summary>
    ''' Delay types need a positive After. Type 10 needs ExecuteOn to be later than UTC now, so a
    ''' past moment disables it. Any other type is disabled.
    ''' </summary>
    <JsonIgnore, BsonIgnore> ReadOnly Property Enabled As Boolean
        Get
            Try
                Select Case ScheduleType
                    Case 0, 1, 2
                        If After > 0 Then Return True
                    Case 10
                        If ExecuteOn > Now.ToUniversalTime Then Return True
                End Select
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Property ScheduleType As Integer
    Property ExecuteOn As DateTime
    Property After As Integer

    <JsonIgnore, BsonIgnore> ReadOnly Property Description As String
        Get
            Try
                If Enabled Then
                    Select Case ScheduleType
                        Case 0
                            Return $"After {After} Minute{IIf(After > 1, "s", "")}"
                        Case 1
                            Return $"After {After} Hour{IIf(After > 1, "s", "")}"
                        Case 2
                            Return $"After {After} Day{IIf(After > 1, "s", "")}"
                        Case 10
                            ' ExecuteOn is passed through ToLocalTime and shown in the general
                            ' date/time format.
                            Return $"At {ExecuteOn.ToLocalTime:G}"
                    End Select
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Delay types add After to UTC now at the moment of reading, so the value changes with each
    ''' read. For example, type 1 with After 2, read at 10:00 UTC, yields 12:00 UTC. Type 10 formats
    ''' ExecuteOn unchanged, and a disabled schedule returns an empty string.
    ''' </summary>
    <JsonIgnore, BsonIgnore> ReadOnly Property Header As String
        Get
            Try
                If Not Enabled Then Return ""
                Select Case ScheduleType
                    Case 0
                        Return ExtensionMethods.DateAndTimeStringSQLFormat(Now.ToUniversalTime.AddMinutes(After))
                    Case 1
                        Return ExtensionMethods.DateAndTimeStringSQLFormat(Now.ToUniversalTime.AddHours(After))
                    Case 2
                        Return ExtensionMethods.DateAndTimeStringSQLFormat(Now.ToUniversalTime.AddDays(After))
                    Case 10
                        Return ExtensionMethods.DateAndTimeStringSQLFormat(ExecuteOn)
                    Case Else
                        Return ""
                End Select
            Catch
                Return ""
            End Try
        End Get
    End Property

End Class
