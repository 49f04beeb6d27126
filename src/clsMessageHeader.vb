Imports Newtonsoft.Json

''' <summary>
''' The header fields of a message in their original order. A field may repeat, as Received
''' does.
''' </summary>
Public Class clsMessageHeader
    Public Property Items As New List(Of clsMessageHeaderValue)

    Public Sub Add(Header As String, Value As String)
        Items.Add(New clsMessageHeaderValue With {.Header = If(Header, ""), .Value = If(Value, "")})
    End Sub

    ''' <summary>
    ''' The value of the first field with this name, ignoring case, or "" when there is none.
    ''' </summary>
    Public Function HeaderValueForName(Name As String) As String
        For Each Item As clsMessageHeaderValue In Items
            If String.Equals(Item.Header.Trim, Name, StringComparison.OrdinalIgnoreCase) Then Return Item.Value
        Next
        Return ""
    End Function

    ''' <summary>
    ''' All fields as "Name: Value" lines, each ending with CRLF.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property HeadersString As String
        Get
            Dim sb As New Text.StringBuilder
            For Each Item As clsMessageHeaderValue In Items
                sb.Append(Item.HeaderLine)
            Next
            Return sb.ToString
        End Get
    End Property
End Class
