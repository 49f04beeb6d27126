' Turns HTML text, an image, a message, a web address or a local HTML file into a PDF on disk
' through the HiQPdf HtmlToPdf converter. A caller fills a clsDocumentSaveAsPDFOptions object and
' passes it to Save. Save sets page size, orientation, margins, password, font embedding and table
' of contents, adds an optional header and footer, then picks the source from the Render flags and
' writes to SaveTo. Results come back through the same options object: Success and Result.
' HTMLWrapImageFile builds an HTML page around an image file, which can be supplied as the Html to
' convert.
Imports System.Drawing
Imports System.IO
Imports HiQPdf

Public Class clsDocumentSaveAsPDF

    ''' <summary>
    ''' Returns "" when ImagePath is null or empty, and also when any step throws, such as a missing
    ''' file or one System.Drawing cannot load. Callers therefore cannot tell those cases apart.
    ''' </summary>
    Public Function HTMLWrapImageFile(ByVal ImagePath As String, Optional ByVal Centered As Boolean = False, Optional ByVal Bordered As Boolean = False) As String
        Try
            'given the imagefile wraps it with an html img tag and returns an html fragment
            ' to embed it insite another document and then be convert to PDF using the HTML to PDF converter
            Dim HTMLFragment As String
            Dim strBorder As String = ""

            If Not String.IsNullOrEmpty(ImagePath) Then
                Dim imageHeight As Integer
                Dim imageWidth As Integer
                ' The file is opened read-only with FileShare.Read, and the image is loaded
                ' without data validation. Only its pixel size is kept, and both objects are
                ' disposed before the HTML is built.
                Using stream As New System.IO.FileStream(ImagePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using image As System.Drawing.Image = System.Drawing.Image.FromStream(stream, False, False)
                        imageHeight = image.Height
                        imageWidth = image.Width

                    End Using
                End Using

                Dim url As String = $"file:///{ImagePath.Replace("\", "/")}"

                ' The style attribute starts with a space so it can be appended straight after the
                ' src attribute's closing quote in either template.
                If Bordered = True Then strBorder = " style=""border-radius: 6px;border: 1px solid #ddd;padding:5px;"""

                ' The centered template fixes the img size to the loaded pixels, so an 800 by 600
                ' image gives height="600" width="800". The plain template has no size or title.
                If Centered = True Then
                    HTMLFragment = "<html>
<head>
    <meta name=""viewport"" content=""width=device-width, initial-scale=1.0"">
    <title>%filename%</title>
    <style>
        body {display:flex;justify-content:center;margin-top:50px;}
    </style>
</head>
<body>
    <img src=""%url%"" height=""%height%"" width=""%width%""%border%>
</body>
</html>"
                    HTMLFragment = HTMLFragment.Replace("%filename%", ImagePath.NameFromPath)
                    HTMLFragment = HTMLFragment.Replace("%height%", imageHeight.ToString)
                    HTMLFragment = HTMLFragment.Replace("%width%", imageWidth.ToString)
                Else
                    HTMLFragment = "<html><body><p><img src=""%url%""%border%></p></body></html>"
                End If

                ' border and url are shared by both templates, so they are filled after the
                ' branch. filename, height and width exist only in the centered one.
                HTMLFragment = HTMLFragment.Replace("%border%", strBorder)
                HTMLFragment = HTMLFragment.Replace("%url%", url)

                Return HTMLFragment
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Exceptions are caught and their text goes into Settings.Result. Success is only ever set to
    ''' True here and never cleared, so on failure it keeps whatever value it had before the call.
    ''' </summary>
    Public Sub Save(ByVal Settings As clsDocumentSaveAsPDFOptions)
        Try
            Dim converter = New HtmlToPdf()

            ' When SaveTo is empty, the full FileName path goes to SaveTo, and its bare name
            ' goes back to FileName.
            If Settings.SaveTo.Length = 0 Then
                Settings.SaveTo = Settings.FileName
                Settings.FileName = NameFromPath(Settings.FileName)

            End If

            'setup new converter object
            converter.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
            ' Any name GetSelectedPageSize does not know gives A4.
            converter.Document.PageSize = GetSelectedPageSize(Settings.PageSize)
            If Settings.Landscape = True Then
                'landscape mode
                converter.Document.PageOrientation = PdfPageOrientation.Landscape

            Else
                converter.Document.PageOrientation = PdfPageOrientation.Portrait
            End If

            ' The single Margin value is passed to PdfMargins. SetPDFHeader and SetPDFFooter later
            ' subtract its Left and Right from the page width.
            converter.Document.Margins = New PdfMargins(Settings.Margin)
            ' Password defaults to "" in the options class.
            converter.Document.Security.OpenPassword = Settings.Password
            converter.Document.FontEmbedding = True
            converter.Document.TableOfContents.TocEntriesForHeadingTags = Settings.TableOfContents

            converter.Document.TableOfContents.TableStyle = "body {font-family:'Segoe UI', Arial, Helvetica, sans-serif;}"
            'if we have a header or footer then setup and add to the PDF Doc

            If Settings.Header.Length > 0 Then
                ' Must run after page size, orientation and margins are set, because SetPDFHeader
                ' reads them to size the header content.
                SetPDFHeader(converter.Document, Settings)
            End If
            If Settings.Footer.Length > 0 Then
                SetPDFFooter(converter.Document, Settings)
            End If

            ' The flags are tested in order, so RenderImage wins over RenderMessage, which wins
            ' over RenderHTML. With none set, Url is treated as a web address or a file path.
            If Settings.RenderImage = True Then
                converter.ConvertHtmlToFile(Settings.Html, Nothing, Settings.SaveTo)
                Settings.Result = $"Created PDF from image to {Settings.SaveTo}"
                Settings.Success = True
            ElseIf Settings.RenderMessage = True Then
                converter.ConvertHtmlToFile(Settings.Html, "", Settings.SaveTo)
                Settings.Result = $"Created PDF version of message to {Settings.SaveTo}"
                Settings.Success = True
            ElseIf Settings.RenderHTML = True Then
                'simple html present as part of the settings
                converter.ConvertHtmlToFile(Settings.Html, "", Settings.SaveTo)
                Settings.Result = $"Created PDF version of HTML to {Settings.SaveTo}"
                Settings.Success = True
            Else
                'lets see if its a URL or an file and process
                If IsUrl(Settings.Url) = True Then
                    ' The proxy applies only to the URL branch and only when HTTPProxyType is
                    ' above 0. Types other than Tunnelling and Socks5 get host, port and
                    ' credentials but leave the protocol at the converter's default.
                    If TGlobals.LocalSettings.Settings.HTTPProxyType > 0 Then
                        'we need to modify the HTTP request to add a proxy
                        converter.Proxy.Host = TGlobals.LocalSettings.Settings.HTTPProxyServer
                        converter.Proxy.Port = TGlobals.LocalSettings.Settings.HTTPProxyPort
                        converter.Proxy.Username = TGlobals.LocalSettings.Settings.HTTPProxyUser
                        converter.Proxy.Password = TGlobals.LocalSettings.Settings.HTTPProxyPassword
                        Select Case TGlobals.LocalSettings.Settings.HTTPProxyType
                            Case SettingsProxyType.Tunnelling
                                converter.Proxy.Protocol = ProxyProtocol.HttpTunnel
                            Case SettingsProxyType.Socks5
                                converter.Proxy.Protocol = ProxyProtocol.Socks5
                        End Select

                    End If
                    'its a url that exists then
                    'we'll pass it to the PDF converter and let it do all the hard work
                    converter.ConvertUrlToFile(Settings.Url, Settings.SaveTo)
                ElseIf CheckFileExists(Settings.Url) = True Then
                    ' its a file so read the text from disk and process
                    Settings.Html = ReadFileToString(Settings.Url)
                    ' The file's text is stored in Settings.Html, so the caller can see what was
                    ' converted.
                    converter.ConvertHtmlToFile(Settings.Html, "", Settings.SaveTo)
                Else
                    ' Exit Sub leaves Success untouched and skips the success message below.
                    Settings.Result = $"Could not create PDF from { Settings.Url}. File does not exist"
                    Exit Sub
                End If
                Settings.Result = $"Created PDF version of {Settings.Url} to {Settings.SaveTo}"
                Settings.Success = True
            End If
        Catch ex As Exception
            'problems with saving
            Settings.Result = Err.Description
        End Try

    End Sub

    ''' <summary>
    ''' A HeaderHeight of 0 means 50. The content width is the page width minus left and right
    ''' margins, using the page height instead in landscape. For example, a page 600 wide with
    ''' margins of 20 gives 560. Errors are swallowed, so Save goes on without a header.
    ''' </summary>
    Private Sub SetPDFHeader(PDFDoc As HiQPdf.PdfDocumentControl, ByVal Settings As clsDocumentSaveAsPDFOptions)
        Try
            'Setup header for the PDF Conversion
            Dim headerheight = Settings.HeaderHeight
            ' Only exactly 0 is replaced; any other value, including a negative one, is passed
            ' through.
            If headerheight = 0 Then headerheight = 50

            PDFDoc.Header.Enabled = True
            PDFDoc.Header.Height = headerheight

            'Setup the header 

            Dim pageWidth = PDFDoc.PageSize.Width

            If PDFDoc.PageOrientation = PdfPageOrientation.Landscape Then
                pageWidth = PDFDoc.PageSize.Height
            End If

            Dim contentWidth = pageWidth - PDFDoc.Margins.Left - PDFDoc.Margins.Right
            Dim contentHeight = PDFDoc.Header.Height

            ' create the header HTML element to fit the header area

            Dim headerHtml As HiQPdf.PdfHtml = New PdfHtml(0, 0, contentWidth, contentHeight, Settings.Header, Nothing)
            ' The header HTML is placed at 0,0 and sized to the computed content width and the
            ' header height.
            PDFDoc.Header.Layout(headerHtml)

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' A FooterHeight of 0 means 50. The footer HTML is laid out first, then optional page numbers.
    ''' Any exception is swallowed, so Save continues without a complete footer.
    ''' </summary>
    Private Sub SetPDFFooter(PDFDoc As HiQPdf.PdfDocumentControl, ByVal Settings As clsDocumentSaveAsPDFOptions)
        Try
            'Setup footer for the PDF Conversion
            Dim footerheight = Settings.FooterHeight
            If footerheight = 0 Then footerheight = 50

            PDFDoc.Footer.Enabled = True
            PDFDoc.Footer.Height = footerheight

            'Setup the footer 

            Dim pageWidth = PDFDoc.PageSize.Width

            If PDFDoc.PageOrientation = PdfPageOrientation.Landscape Then
                pageWidth = PDFDoc.PageSize.Height
            End If

            Dim contentWidth = pageWidth - PDFDoc.Margins.Left - PDFDoc.Margins.Right
            Dim contentHeight = PDFDoc.Footer.Height

            ' create the footer HTML element and fit it to the footer height
            Dim footerHtml As HiQPdf.PdfHtml = New PdfHtml(5, 5, 0, contentHeight, Settings.Footer, Nothing)
            footerHtml.FitDestHeight = True
            PDFDoc.Footer.Layout(footerHtml)
            If Settings.FooterPageNumbers = True Then
                ' add page number to footer
                Dim footerFont As Font = New Font(New FontFamily("Segoe UI"), 8, GraphicsUnit.Point)
                ' The text sits 12 units above the footer bottom, so the default height of 50
                ' gives y = 38. {CrtPage} and {PageCount} are placeholders that the converter
                ' fills in on each page.
                Dim footerText As PdfText = New PdfText(5, contentHeight - 12, "Page {CrtPage} of {PageCount}", footerFont)
                ' Right alignment pushes the page numbers to the right edge of the footer.
                footerText.HorizontalAlign = PdfTextHAlign.Right
                footerText.EmbedSystemFont = True
                footerText.ForeColor = System.Drawing.Color.DarkGreen
                PDFDoc.Footer.Layout(footerText)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "a4", "A11", an empty string or Nothing all fall
    ''' through to A4.
    ''' </summary>
    Private Function GetSelectedPageSize(ByVal PageSize As String) As HiQPdf.PdfPageSize

        Try
            Select Case PageSize
                Case "A0"
                    Return PdfPageSize.A0
                Case "A1"
                    Return PdfPageSize.A1
                Case "A10"
                    Return PdfPageSize.A10
                Case "A2"
                    Return PdfPageSize.A2
                Case "A3"
                    Return PdfPageSize.A3
                Case "A4"
                    Return PdfPageSize.A4
                Case "A5"
                    Return PdfPageSize.A5
                Case "A6"
                    Return PdfPageSize.A6
                Case "A7"
                    Return PdfPageSize.A7
                Case "A8"
                    Return PdfPageSize.A8
                Case "A9"
                    Return PdfPageSize.A9
                Case "ArchA"
                    Return PdfPageSize.ArchA
                Case "ArchB"
                    Return PdfPageSize.ArchB
                Case "ArchC"
                    Return PdfPageSize.ArchC
                Case "ArchD"
                    Return PdfPageSize.ArchD
                Case "ArchE"
                    Return PdfPageSize.ArchE
                Case "B0"
                    Return PdfPageSize.B0
                Case "B1"
                    Return PdfPageSize.B1
                Case "B2"
                    Return PdfPageSize.B2
                Case "B3"
                    Return PdfPageSize.B3
                Case "B4"
                    Return PdfPageSize.B4
                Case "B5"
                    Return PdfPageSize.B5
                Case "Flsa"
                    Return PdfPageSize.Flsa
                Case "HalfLetter"
                    Return PdfPageSize.HalfLetter
                Case "Ledger"
                    Return PdfPageSize.Ledger
                Case "Legal"
                    Return PdfPageSize.Legal
                Case "Letter"
                    Return PdfPageSize.Letter
                Case "Letter11x17"
                    Return PdfPageSize.Letter11x17
                Case "Note"
                    Return PdfPageSize.Note
                Case Else
                    Return PdfPageSize.A4
            End Select
        Catch ex As Exception
            Return PdfPageSize.A4
        End Try
    End Function

End Class
''' <summary>
''' Carries the inputs to Save and its outputs, Success and Result. String defaults of "" mean
''' absent header, footer, password and SaveTo. Zero heights mean the default of 50.
''' </summary>
Public Class clsDocumentSaveAsPDFOptions
    Public Property RenderMessage As Boolean
    Public Property RenderImage As Boolean
    Public Property RenderHTML As Boolean
    ''' <summary>
    ''' When left empty, Save copies FileName into it and reduces FileName to its bare name.
    ''' </summary>
    Public Property SaveTo As String = ""
    Public Property FileName As String = ""
    Public Property Password As String = ""
    Public Property Html As String = ""
    Public Property Url As String = ""
    Public Property Header As String = ""
    Public Property HeaderHeight As Integer
    Public Property Footer As String = ""
    Public Property FooterHeight As Integer
    Public Property FooterPageNumbers As Boolean
    ''' <summary>
    ''' Must use the exact spellings in GetSelectedPageSize, otherwise A4 is used.
    ''' </summary>
    Public Property PageSize As String = "A4"
    Public Property Landscape As Boolean
    Public Property Margin As Integer
    Public Property TableOfContents As Boolean
    Public Property Success As Boolean
    ''' <summary>
    ''' Holds either a confirmation naming SaveTo or the caught error's description.
    ''' </summary>
    Public Property Result As String = ""

End Class
