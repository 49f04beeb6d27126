' Moves the CSS of an HTML string into inline style attributes with PreMailer, exposed as a
' default indexed property so callers write obj(html, baseUrl). Empty input gives an empty string,
' while input that fails the IsHtml check, or any exception, returns the original HTML unchanged.
Imports AngleSharp
Imports PreMailer.Net
Public Class clsHTMLCSSInline

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Convert HTML CSS to inline
    ''' </summary>
    Default Public ReadOnly Property HTMLCssToInLine(HTML As String, Optional BaseUrl As String = "") As String
        Get
            Try
                If String.IsNullOrEmpty(HTML) = False Then
                    If HTML.IsHtml Then
                        Dim objUri As Uri = Nothing
                        ' A base URL that fails the IsUrl check leaves objUri as Nothing, so
                        ' PreMailer runs without one.
                        If BaseUrl.IsUrl Then objUri = New Uri(BaseUrl)
                        Dim objPreMailer As PreMailer.Net.PreMailer = New PreMailer.Net.PreMailer(HTML, objUri)
                        Dim mailerResult As InlineResult = objPreMailer.MoveCssInline
                        Dim s As String = mailerResult.Html
                        ' Self-closing title tags in the output become an open and close pair; the
                        ' spellings with and without a space are checked separately.
                        If s.ContainsCaseInsensitive($"<title/>") Then s = s.ReplaceCaseInsensitive("<title/>", "<title></title>")
                        If s.ContainsCaseInsensitive($"<title />") Then s = s.ReplaceCaseInsensitive("<title />", "<title></title>")
                        Return s
                    Else
                        Return HTML
                    End If
                Else
                    Return ""
                End If
            Catch
                Return HTML
            End Try
        End Get
    End Property

End Class
