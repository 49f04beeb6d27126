' Holds a named string value that can also be read or written as one tab-separated line through
' TableData, which is kept out of JSON and LiteDB storage.
Imports Newtonsoft.Json

Public Class clsKeyValuePair
    Public Property Name As String
    Public Property Value As String
    Public Sub New()
    End Sub
    Public Sub New(Optional ForName As String = "", Optional ForValue As String = "")
        Name = ForName
        Value = ForValue
    End Sub
    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property TableData As String
        Get
            Return Name & vbTab & Value
        End Get
        Set(NewData As String)
            ' Splits at the first tab only: "a\tb\tc" gives Name "a" and Value "b  c".
            Dim Ndx = NewData.IndexOf(vbTab)
            If Ndx <> -1 Then
                Name = NewData.Substring(0, Ndx).Trim
                Value = NewData.Substring(Ndx + 1).Trim.Replace(vbTab, "  ")
            Else
                ' With no tab, the whole untrimmed text becomes Name.
                Name = NewData
                Value = ""
            End If
        End Set
    End Property

End Class
