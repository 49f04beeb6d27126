' Stand-in for Chilkat's CkDateTime (Chilkat .NET is not served here): one moment in time on the framework's
' DateTime, kept in UTC. The Boolean argument of each member says whether the value given or returned is
' local time (True) or UTC (False); a "local" Unix time counts seconds from 1970-01-01 on the local clock.
Namespace Chilkat

    Public Class CkDateTime
        Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Unspecified)
        Private Utc As DateTime = DateTime.UtcNow

        Public Function SetFromCurrentSystemTime() As Boolean
            Utc = DateTime.UtcNow
            Return True
        End Function

        Public Sub SetFromUnixTime64(BLocal As Boolean, T As Long)
            Dim clock As DateTime = Epoch.AddSeconds(T)
            If BLocal Then
                Utc = DateTime.SpecifyKind(clock, DateTimeKind.Local).ToUniversalTime
            Else
                Utc = DateTime.SpecifyKind(clock, DateTimeKind.Utc)
            End If
        End Sub

        Public Function SetFromDateTime(BLocal As Boolean, Dt As DateTime) As Boolean
            If BLocal Then
                Utc = DateTime.SpecifyKind(Dt, DateTimeKind.Local).ToUniversalTime
            Else
                Utc = DateTime.SpecifyKind(Dt, DateTimeKind.Utc)
            End If
            Return True
        End Function

        Public Function GetAsDateTime(BLocal As Boolean) As DateTime
            Return If(BLocal, Utc.ToLocalTime, Utc)
        End Function

        Public Function GetAsUnixTimeStr(BLocal As Boolean) As String
            Dim clock As DateTime = If(BLocal, Utc.ToLocalTime, Utc)
            Dim secs As Long = CLng(Math.Floor((DateTime.SpecifyKind(clock, DateTimeKind.Unspecified) - Epoch).TotalSeconds))
            Return secs.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
