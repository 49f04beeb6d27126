' Stand-in for Chilkat's BinData (Chilkat .NET is not served here): a byte buffer on the framework, with
' base64 as the encoding the callers use.
Imports System.IO

Namespace Chilkat

    Public Class BinData
        Private Data As Byte() = New Byte() {}

        Public ReadOnly Property NumBytes As Integer
            Get
                Return Data.Length
            End Get
        End Property

        Public Function GetBinary() As Byte()
            Return DirectCast(Data.Clone, Byte())
        End Function

        Public Function LoadBinary(Bytes As Byte()) As Boolean
            If Bytes Is Nothing Then Return False
            Data = DirectCast(Bytes.Clone, Byte())
            Return True
        End Function

        Public Function LoadFile(Path As String) As Boolean
            Try
                Data = File.ReadAllBytes(Path)
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                Return False
            End Try
        End Function

        ''' <summary>Decodes the text and appends the bytes; False for bad text or an encoding other than base64.</summary>
        Public Function AppendEncoded(EncData As String, Encoding As String) As Boolean
            If EncData Is Nothing OrElse Not IsBase64(Encoding) Then Return False
            Try
                Dim more As Byte() = Convert.FromBase64String(EncData)
                Dim joined(Data.Length + more.Length - 1) As Byte
                Buffer.BlockCopy(Data, 0, joined, 0, Data.Length)
                Buffer.BlockCopy(more, 0, joined, Data.Length, more.Length)
                Data = joined
                Return True
            Catch ex As FormatException
                Return False
            End Try
        End Function

        Public Function GetEncoded(Encoding As String) As String
            If Not IsBase64(Encoding) Then Return Nothing
            Return Convert.ToBase64String(Data)
        End Function

        Private Shared Function IsBase64(Encoding As String) As Boolean
            Return String.Equals(Encoding, "base64", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
