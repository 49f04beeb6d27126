Imports AngleSharp
Imports AngleSharp.Dom
Imports Chilkat
Imports UnDotNet.HtmlToText

''' <summary>
''' Helper class to convert HTML to more flat text with options to improve output for LLM
''' </summary>
Public Class clsHTMLToTextConverter

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Input HTML
    ''' </summary>
    Public Property HTML As String = ""
    ''' <summary>
    ''' HTML tags to drop from the content
    ''' Defaults to header, nav, footer, form
    ''' Can be a comma delimited list
    ''' </summary>
    Public Property DropTags As String = "header,nav,footer,form"
    ''' <summary>
    ''' Base url to use
    ''' </summary>
    Public Property BaseURL As String = ""
    ''' <summary>
    ''' Links are dropped
    ''' </summary>
    Public Property IgnoreLinks As Boolean
    ''' <summary>
    ''' Images will be dropped
    ''' </summary>
    Public Property IgnoreImages As Boolean = true
    ''' <summary>
    ''' Wrapping column to use
    ''' </summary>
    Public Property RightMargin As Integer = 300
    ''' <summary>
    ''' Attempt to preserve tables
    ''' </summary>
    Public Property Tables As Boolean = True
    ''' <summary>
    ''' Converts with Chilkat. This property is also the fallback for PlainText.
    ''' </summary>
    Public ReadOnly Property PlainTextChilkat() As String
        Get
            Try
                If Not String.IsNullOrEmpty(DropTags) Then
                    Dim arrDropTags As List(Of String) = DropTags.SplitToList(",")
                    For Each strTag As String In arrDropTags
                        ' RemoveHTMLTag writes back to the HTML property, so reading this property
                        ' permanently strips the drop tags from HTML.
                        If strTag.Trim.Length > 0 Then HTML = HTML.RemoveHTMLTag(strTag)
                    Next
                End If
                
                Dim txt As New Chilkat.HtmlToText
                txt.UnlockComponent("CHILKAT_UNLOCK_CODE")
                txt.RightMargin = RightMargin
                txt.SuppressLinks = IgnoreLinks
                Dim strText As String = txt.ToText(HTML)
                If Not String.IsNullOrEmpty(strText) Then
                    ' A run of exactly RightMargin dashes, 300 by default, is cut to 20 dashes.
                    strText = strText.Replace(New String("-", RightMargin), "--------------------")
                    Return strText.NormalizeWhiteSpace.RemoveRepeatedBlankLines.Trim
                Else
                    Return ""
                End If

            Catch
                ' On failure this returns the HTML, with drop tags already removed, rather than
                ' text.
                Return HTML
            End Try
        End Get
    End Property
    Public ReadOnly PROPERTY PlainText() As String
        Get
            Try
                'Set options for the HTML to text converter with more pragmatic settings
                Dim options As UnDotNet.HtmlToText.HtmlToTextOptions = new UnDotNet.HtmlToText.HtmlToTextOptions
                
                If Not String.IsNullOrEmpty(DropTags) Then
                    Dim arrDropTags As List(Of String) = DropTags.SplitToList(",")
                    For Each strTag As String In arrDropTags
                        If strTag.Trim.Length > 0
                            ' Each drop tag is both skipped by the converter's selector and
                            ' removed from HTML. The removal changes the HTML property for later
                            ' reads.
                            options.Selector(strTag.Trim.ToLower).Format = "skip"
                            HTML = HTML.RemoveHTMLTag(strTag)
                        End If
                    Next
                End If
                
                DirectCast(options, UnDotNet.HtmlToText.Options).Wordwrap = RightMargin
                If BaseURL.Length > 0 Then
                    options.A.Options.BaseUrl = BaseURL
                    options.Img.Options.BaseUrl = BaseURL
                End If
                ' Only the href is hidden; the link text stays in the output.
                If IgnoreLinks Then
                    options.A.Options.IgnoreHref = True
                    options.A.Options.HideLinkHrefIfSameAsText = True
                End If
                If IgnoreImages Then   
                    options.Img.Format = "skip"
                End If
                options.Ul.Options.ItemPrefix = " - "   
                ' Horizontal rules come out four characters long.
                options.Hr.Options.Length = 4
                If Tables Then
                    ' Data-table layout is used only when thead or th tags appear. Other tables
                    ' keep the converter's default format.
                    If HTML.ContainsTag("thead") OrElse HTML.ContainsTag("th") Then options.Table.Format = "dataTable"
                End If

                ' Convert the HTML string to plain text
                Dim converter As UnDotNet.HtmlToText.HtmlToTextConverter = new UnDotNet.HtmlToText.HtmlToTextConverter()
                Dim strText As String = converter.Convert(HTML, options)
                Return strText.NormalizeWhiteSpace.RemoveRepeatedBlankLines.Trim
            Catch
                ' Falls back to Chilkat, which runs on HTML already stripped of the drop tags.
                Return PlainTextChilkat
            End Try
        End Get
    End Property
#Region "Private Members"
    Private strHTML As String = ""
#End Region
End Class
