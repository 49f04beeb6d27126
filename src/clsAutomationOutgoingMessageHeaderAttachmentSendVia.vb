' Holds the smaller types an outgoing message carries. A custom header is a name/value pair. An
' attachment is stored as Base64 text, with lazily decoded bytes and type, size and .eml checks
' derived from it. The send-via settings choose between an SMTP relay and SendGrid from which
' fields are filled in.
Imports Newtonsoft.Json

Public Class clsAutomationOutgoingMessageHeader
	Public Property Header As String
	Public Property Value As String
End Class

Public Class clsAutomationOutgoingMessageAttachment
	Public Property Filename As String = ""
	Public Property Base64 As String
	Public Property ContentId As String
	''' <summary>
	''' Holds the decoded Base64, built on the first read of Binary and never refreshed. Base64 must
	''' therefore be set before Binary, Size or AttachedEmail is first used.
	''' </summary>
	Private ckBin As Chilkat.BinData

	<JsonIgnore>
	Public ReadOnly Property Binary As Byte()
		Get
			Try

				If ckBin Is Nothing Then
					ckBin = New Chilkat.BinData
					ckBin.AppendEncoded(Base64, "base64")
				End If

				Return ckBin.GetBinary

			Catch ex As Exception
				' A decoding error gives Nothing, which Size turns into 0 and AttachedEmail into
				' Nothing.
				Return Nothing
			End Try
		End Get
	End Property

	<JsonIgnore>
	Public ReadOnly Property Size As Integer
		Get
			Try
				Dim BinaryData As Byte() = Binary
				Return BinaryData.Length
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property

	<JsonIgnore>
	Public ReadOnly Property IsEml As Boolean
		Get
			Try
				' Decided by the file name alone. FileNameExtension's result must equal "eml"
				' exactly.
				If FileNameExtension(Filename) = "eml" Then
					Return True
				Else
					Return False
				End If
			Catch ex As Exception
				Return False
			End Try
		End Get

	End Property

	<JsonIgnore>
	Public ReadOnly Property AttachedEmail As Chilkat.Email
		Get
			Try
				Dim NewEmail As New Chilkat.Email
				' The bytes are parsed as a complete MIME message. Returns Nothing when parsing
				' fails.
				If NewEmail.SetFromMimeBytes(Binary) Then
					Return NewEmail
				Else
					Return Nothing
				End If
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property

	Public ReadOnly Property ContentType As String
		Get
			' Derived from the file name on every read and has no setter. Mime and SendGridJson
			' skip the type when this is empty.
			Return FileNameMimeType(Filename)
		End Get
	End Property

End Class

Public Class clsAutomationOutgoingMessageSendVia
	Public Property SMTPServer As String = ""
	Public Property SMTPPort As Integer
	Public Property SMTPSecure As Boolean
	Public Property SMTPSSLOption As Integer
	Public Property SMTPUser As String = ""
	Public Property SMTPPass As String = ""
	Public Property SendGridKey As String = ""


	<JsonIgnore>
	Public ReadOnly Property Enabled As Boolean
		Get
			' True when SendViaOption is 1 or 2.
			If SendViaOption > 0 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	<JsonIgnore>
	Public ReadOnly Property Description As String
		Get
			Try

				' The SMTP text appears only when a server is set and no SendGrid key is present.
				' Any key gives the SendGrid text.
				If Not String.IsNullOrEmpty(SMTPServer) And String.IsNullOrEmpty(SendGridKey) Then
					Return $"Via SmartHost {SMTPServer} user {SMTPUser}"
				ElseIf Not String.IsNullOrEmpty(SendGridKey) Then
					Return $"Via SendGrid"
				Else
					Return $"Not Configured"
				End If

			Catch ex As Exception
				Return ""
			End Try
		End Get
	End Property

	<JsonIgnore>
	Public ReadOnly Property SendViaOption As Integer
		Get
			' A server name takes priority, so a configuration with both a server and a key
			' returns 1.
			If Not String.IsNullOrEmpty(SMTPServer) Then
				Return 1
			ElseIf Not String.IsNullOrEmpty(SendGridKey) Then
				Return 2
			Else
				Return 0
			End If
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function

End Class
