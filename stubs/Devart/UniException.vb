' Stand-in for Devart dotConnect Universal's UniException (not served here): the error of the database
' provider behind a UniConnection/UniCommand, carrying its message and error code.
Imports System.Data.Common
Imports System.Runtime.InteropServices

Namespace Global.Devart.Data.Universal
    Public Class UniException
        Inherits DbException

        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
            If TypeOf inner Is ExternalException Then HResult = CType(inner, ExternalException).ErrorCode
        End Sub

        ' Runs a provider call and hands its database errors on as UniException.
        Friend Shared Function Wrap(Of T)(work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As DbException When Not TypeOf ex Is UniException
                Throw New UniException(ex.Message, ex)
            End Try
        End Function
    End Class
End Namespace
