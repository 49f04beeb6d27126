' Stand-in for Devart dotConnect Universal's UniCommand (not served here): runs its text with its parameters
' through a command of the provider behind its UniConnection.
Imports System.Data
Imports System.Data.Common

Namespace Global.Devart.Data.Universal
    Public Class UniCommand
        Implements IDisposable

        Private providerCommand As DbCommand

        Public Property CommandText As String = ""
        Public Property Connection As UniConnection
        Public ReadOnly Property Parameters As New UniParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As UniConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Function ExecuteScalar() As Object
            Return UniException.Wrap(Function() ProviderCommandWithParameters().ExecuteScalar())
        End Function

        Public Function ExecuteReader() As DbDataReader
            Return UniException.Wrap(Function() ProviderCommandWithParameters().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return UniException.Wrap(Function() ProviderCommandWithParameters().ExecuteNonQuery())
        End Function

        ' A fresh provider command for each run, so parameters and text changed in between are taken.
        Private Function ProviderCommandWithParameters() As DbCommand
            If Connection Is Nothing Then Throw New InvalidOperationException("UniCommand has no Connection.")
            Dispose()
            providerCommand = Connection.ProviderConnection.CreateCommand()
            Connection.OpenCommands.Add(providerCommand)
            providerCommand.CommandText = CommandText
            For Each p In Parameters
                Dim pp As DbParameter = providerCommand.CreateParameter()
                pp.ParameterName = p.ParameterName
                Dim t = p.ProviderDbType
                If t.HasValue Then pp.DbType = t.Value
                If p.Size <> 0 Then pp.Size = p.Size
                If p.Precision > 0 Then CType(pp, System.Data.IDbDataParameter).Precision = p.Precision
                If p.Scale > 0 Then CType(pp, System.Data.IDbDataParameter).Scale = p.Scale
                pp.Value = ProviderValue(p.Value, t)
                providerCommand.Parameters.Add(pp)
            Next
            Return providerCommand
        End Function

        ' Text given to a typed parameter is converted to that type, as not every provider does it itself.
        Private Shared Function ProviderValue(value As Object, t As DbType?) As Object
            If value Is Nothing Then Return DBNull.Value
            Dim text As String = TryCast(value, String)
            If text Is Nothing OrElse Not t.HasValue Then Return value
            Dim culture = System.Globalization.CultureInfo.InvariantCulture
            Select Case t.Value
                Case DbType.Date, DbType.DateTime, DbType.DateTime2 : Return Date.Parse(text, culture)
                Case DbType.DateTimeOffset : Return DateTimeOffset.Parse(text, culture)
                Case DbType.Guid : Return Guid.Parse(text)
                Case DbType.Boolean : Return Boolean.Parse(text)
                Case DbType.Byte, DbType.Int16, DbType.Int32, DbType.Int64 : Return Convert.ToInt64(text, culture)
                Case DbType.Decimal, DbType.Currency, DbType.Double, DbType.Single : Return Decimal.Parse(text, culture)
                Case Else : Return value
            End Select
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If providerCommand Is Nothing Then Return
            If Connection IsNot Nothing Then Connection.OpenCommands.Remove(providerCommand)
            providerCommand.Dispose()
            providerCommand = Nothing
        End Sub
    End Class
End Namespace
