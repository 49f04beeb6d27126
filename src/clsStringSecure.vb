' Assigning SecureValue encrypts the input, StringValue decrypts on demand, and the private
' SecureValueStored lets Json write and read the already encrypted text unchanged.
Imports Newtonsoft.Json
''' <summary>
''' Holds a string only in encrypted form. SecureValue is the name of the serialized member.
''' </summary>
Public Class clsStringSecure
    Private strValue As String = ""
    <JsonIgnore>
    Public Property SecureValue As String
        Get
            Return strValue
        End Get
        Set(value As String)
            ' Null or empty input is stored as "" without encryption, so StringValue later returns
            ' "" without decrypting.
            If Not String.IsNullOrEmpty(value) Then
                strValue = value.EncryptStringToBase64()
            Else
                strValue = ""
            End If
        End Set
    End Property

    <JsonProperty("SecureValue")>
    Private Property SecureValueStored As String
        Get
            Return strValue
        End Get
        Set(value As String)
            ' A null from Json becomes "", so the Length check in StringValue never meets Nothing.
            strValue = If(value, "")
        End Set
    End Property

    <JsonIgnore>
    Public ReadOnly Property StringValue As String
        Get
            If strValue.Length > 0 Then
                Return strValue.DecryptStringFromBase64()
            Else
                Return ""
            End If
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function
End Class
