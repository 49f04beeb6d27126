' Renders the pages of a PDF into image files and returns the paths it wrote. Rasterize resets the
' per-call fields (file list, page range, lowercased format, output folder and base name). It then
' either hands off to GemboxPDFToImage or drives the HiQPdf rasterizer, whose per-page event calls
' ImageRendered. Both paths read those fields and append to the shared PDFImageFiles list, so
' Rasterize must set them before either path runs. Failures are logged through the message object
' and DocsError instead of being thrown, so callers receive whatever files were saved before the
' failure.
Imports GemBox.Pdf
Imports System.Drawing.Imaging

Public Class clsDocumentPDFToImage
    Private ReadOnly EMessage As clsMessage
    ''' <summary>
    ''' The code indexes this with a 1-based page number to decide whether a page is wanted, and
    ''' reads FromPage, ToPage and UsePageNumberInFile from it.
    ''' </summary>
    Private PageRange As clsDocumentPageRange
    Private PDFImageFiles As List(Of String)
    ''' <summary>
    ''' Lowercased target format, used both to choose the encoder and as the output file extension.
    ''' </summary>
    Private PDFImageFormat As String = ""
    Private PDFImageOutputFolder As String = ""
    ''' <summary>
    ''' Base file name without extension; page images get "_N" appended to it.
    ''' </summary>
    Private PDFImageOutputFile As String = ""

    Public Sub New(ForMessage As clsMessage)
        EMessage = ForMessage
        ' The list is created here and renewed at the start of each Rasterize call; both paths
        ' append to it.
        PDFImageFiles = New List(Of String)
    End Sub
    'Task: PDF to Image
    'Returns the files created
    Public Function Rasterize(Settings As clsActionPDFConvert, PDFFile As String, OutputFolder As String, Optional OutputFile As String = "") As List(Of String)
        Try
            PDFImageFiles = New List(Of String)
            ' Field names inside the range and format settings are replaced through the message
            ' before they are used.
            PageRange = New clsDocumentPageRange(EMessage.ReplaceFieldNames(Settings.PageRange, False))
            PDFImageFormat = EMessage.ReplaceFieldNames(Settings.ConvertTo, False).ToLower
            PDFImageOutputFile = OutputFile
            ' The trailing backslash lets both paths build paths by plain concatenation of folder,
            ' base name and extension.
            PDFImageOutputFolder = OutputFolder.AppendBackSlashIfMissing
            PDFImageOutputFolder.CheckDirectoryExistsOrCreate(False)
            ' Example: PDFFile "C:\in\report.pdf" with no OutputFile gives the base "report", so a
            ' PNG of page 1 becomes "report.png" in the output folder.
            If PDFImageOutputFile.Length = 0 Then
                PDFImageOutputFile = PDFFile.NameFromPath.FileNameWithoutExtension
            Else
                PDFImageOutputFile = PDFImageOutputFile.FileNameWithoutExtension
            End If
            ' A missing PDF is logged and the freshly emptied list is returned.
            If Not PDFFile.CheckFileExists Then
                EMessage.AddLog($"PDF file {PDFFile} does not exist or access denied.", True, False)
                Return PDFImageFiles
            End If
            ' The HiQPdf path below only applies DPI, colour and password, so any sizing,
            ' multi-frame or TIFF compression setting routes to GemBox, which reads the fields
            ' already set above.
            If Settings.Width > 0 Or Settings.Height > 0 Or Settings.MultiFrameImage Or Not String.IsNullOrEmpty(Settings.TiffCompression) Then
                'Need to use another library to apply settings
                Return GemboxPDFToImage(Settings, PDFFile, OutputFolder, OutputFile)
            End If
            Dim PDFRasterizer As New HiQPdf.PdfRasterizer
            PDFRasterizer.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
            PDFRasterizer.DPI = Settings.Resolution.IntFromString
            If Settings.Color Then
                PDFRasterizer.ColorSpace = HiQPdf.RasterImageColorSpace.Color
            Else
                PDFRasterizer.ColorSpace = HiQPdf.RasterImageColorSpace.Grayscale
            End If
            ' add event handler for PdfPageRasterized event
            AddHandler PDFRasterizer.PdfPageRasterizedEvent, AddressOf ImageRendered
            If Settings.Files.Password.Length > 0 Then
                PDFRasterizer.UserPassword = EMessage.ReplaceFieldNames(Settings.Files.Password, False)
            End If
            ' The inner Try logs a conversion failure but still returns any files the event
            ' handler saved for earlier pages.
            Try
                ' Both bounds at 0 rasterizes every page; otherwise a missing start page defaults
                ' to 1 and ToPage is passed unchanged.
                If PageRange.FromPage = 0 And PageRange.ToPage = 0 Then
                    PDFRasterizer.RaisePageRasterizedEvent(PDFFile)
                Else
                    If PageRange.FromPage = 0 Then
                        PageRange.FromPage = 1
                    End If
                    'Note: Hi to Page inclusive
                    PDFRasterizer.RaisePageRasterizedEvent(PDFFile, PageRange.FromPage, PageRange.ToPage)
                End If
            Catch
                EMessage.AddLog($"PDF {PDFFile} could not be converted to image: {Err.Description}", True, False)
            End Try
            Return PDFImageFiles
        Catch
            DocsError("Rasterize")
            Return PDFImageFiles
        End Try
    End Function
    'Task: Rasterize using Gembox for extended support (eg.. callback cannot be derived)
    Private Function GemboxPDFToImage(Settings As clsActionPDFConvert, PDFFile As String, OutputFolder As String, Optional OutputFile As String = "") As List(Of String)
        Try
            ' The license is set on every call, before any GemBox PDF object is created.
            ComponentInfo.SetLicense("YOUR-GEMBOX-PDF-LICENSE-KEY")
            'Add PDF Password if it exists
            Dim Options As New PdfLoadOptions With {.[ReadOnly] = True}
            If Settings.Files.Password.Length > 0 Then
                Options.Password = EMessage.ReplaceFieldNames(Settings.Files.Password, False)
            End If
            Using Document As PdfDocument = PdfDocument.Load(PDFFile, Options)
                ' Set individual image options.
                Dim ImageSaveOptions As New GemBox.Pdf.ImageSaveOptions()
                ' Default name without a page suffix; only the multi-frame save uses it unchanged.
                Dim OutputImageFile As String = $"{PDFImageOutputFolder}{PDFImageOutputFile}.{PDFImageFormat}"
                Dim Dpi As Double
                ' A non-numeric or non-positive resolution leaves the library's default DPI in
                ' place.
                If Double.TryParse(Settings.Resolution, Dpi) AndAlso Dpi > 0 Then
                    ImageSaveOptions.DpiX = Dpi
                    ImageSaveOptions.DpiY = Dpi
                End If
                If Settings.Height > 0 Then
                    ImageSaveOptions.Height = Settings.Height
                End If
                If Settings.Width > 0 Then
                    ImageSaveOptions.Width = Settings.Width
                End If
                If Not Settings.Color Then
                    ImageSaveOptions.PixelFormat = GemBox.Pdf.PixelFormat.Format8bppGrayScale
                End If

                'https://www.gemboxsoftware.com/pdf/examples/render-pdf-to-raster-image/529
                Select Case PDFImageFormat
                    ' Compression names are matched exactly as written, so an unlisted or
                    ' differently cased name leaves the library default.
                    Case "tiff"
                        'Force tiff
                        ImageSaveOptions.Format = GemBox.Pdf.ImageSaveFormat.Tiff
                        Select Case Settings.TiffCompression
                            Case "Default (Best)", "Default"
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.Default
                            Case "Ccitt3"
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.Ccitt3
                            Case "Ccitt4"
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.Ccitt4
                            Case "Lzw"
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.Lzw
                            Case "Rle"
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.Rle
                            Case "Zip"
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.Zip
                            Case "None", ""
                                ImageSaveOptions.TiffCompression = GemBox.Pdf.TiffCompression.None
                        End Select
                        ' A page count of Integer.MaxValue puts every page into one multi-frame
                        ' TIFF; this is only set in the TIFF branch.
                        If Settings.MultiFrameImage Then
                            ImageSaveOptions.PageCount = Integer.MaxValue
                        End If
                    Case "png"
                        ImageSaveOptions.Format = GemBox.Pdf.ImageSaveFormat.Png
                    Case "gif"
                        ImageSaveOptions.Format = GemBox.Pdf.ImageSaveFormat.Gif
                    Case "jpeg", "jpg"
                        ImageSaveOptions.Format = GemBox.Pdf.ImageSaveFormat.Jpeg
                    Case "bmp"
                        ImageSaveOptions.Format = GemBox.Pdf.ImageSaveFormat.Bmp
                    Case "wmp"
                        ImageSaveOptions.Format = GemBox.Pdf.ImageSaveFormat.Wmp
                End Select

                ' The loop index is zero-based, while PageRange and the file suffix are 1-based.
                ' Example: base "report", png, pages 1–3 selected gives "report.png",
                ' "report_2.png" and "report_3.png"; with UsePageNumberInFile the first becomes
                ' "report_1.png".
                If Not Settings.MultiFrameImage Then
                    'Save individually
                    For Page As Integer = 0 To Document.Pages.Count - 1
                        If PageRange(Page + 1) Then
                            ' The zero-based page index tells Document.Save which page to render;
                            ' the same options object is reused, and only this value changes per
                            ' page.
                            ImageSaveOptions.PageNumber = Page
                            If Page > 0 Or PageRange.UsePageNumberInFile Then
                                OutputImageFile = $"{PDFImageOutputFolder}{PDFImageOutputFile}_{Page + 1}.{PDFImageFormat}"
                            Else
                                OutputImageFile = $"{PDFImageOutputFolder}{PDFImageOutputFile}.{PDFImageFormat}"
                            End If
                            Document.Save(OutputImageFile, ImageSaveOptions)
                            PDFImageFiles.Add(OutputImageFile)
                        End If
                    Next
                Else
                    'Save in a single file
                    Document.Save(OutputImageFile, ImageSaveOptions)
                    ' PageRange is not consulted in this branch, so the single file is saved from
                    ' the whole document.
                    PDFImageFiles.Add(OutputImageFile)
                End If
                Document.Close()
            End Using
            Return PDFImageFiles
        Catch
            DocsError("GemboxPDFToImage")
            Return PDFImageFiles
        End Try
    End Function
    ''' <summary>
    ''' HiQPdf raises this once per rasterized page. PdfPageNumber is 1-based, and file naming
    ''' follows the same rule as the GemBox loop: a suffix for pages after the first, or for every
    ''' page when UsePageNumberInFile is set.
    ''' </summary>
    Private Sub ImageRendered(I As HiQPdf.PdfPageRasterizedParams)
        Try
            If I.PdfPageRasterImage IsNot Nothing Then
                'Should I create this image?
                If PageRange(I.PdfPageRasterImage.PdfPageNumber) Then
                    'Save the image
                    Dim File As String
                    If I.PdfPageRasterImage.PdfPageNumber > 1 Or PageRange.UsePageNumberInFile Then
                        File = $"{PDFImageOutputFolder}{PDFImageOutputFile}_{I.PdfPageRasterImage.PdfPageNumber}.{PDFImageFormat}"
                    Else
                        File = $"{PDFImageOutputFolder}{PDFImageOutputFile}.{PDFImageFormat}"
                    End If
                    ' An existing file at the target path is deleted before saving.
                    File.KillFile
                    Select Case PDFImageFormat
                        Case "bmp"
                            I.PdfPageRasterImage.ImageObject.Save(File, ImageFormat.Bmp)
                        Case "gif"
                            I.PdfPageRasterImage.ImageObject.Save(File, ImageFormat.Gif)
                        Case "png"
                            I.PdfPageRasterImage.ImageObject.Save(File, ImageFormat.Png)
                        Case "jpeg", "jpg"
                            I.PdfPageRasterImage.ImageObject.Save(File, ImageFormat.Jpeg)
                        Case "tiff"
                            I.PdfPageRasterImage.ImageObject.Save(File, ImageFormat.Tiff)
                        ' Any other format, such as "wmp", clears File so nothing is added to the
                        ' list; the page image is still disposed below.
                        Case Else
                            File = ""
                    End Select
                    If File.Length > 0 Then
                        PDFImageFiles.Add(File)
                    End If
                End If
                'From the example, and it gets updated every page
                I.PdfPageRasterImage.Dispose()
            End If
        Catch
            ' The exception is caught here, so it does not propagate back into
            ' RaisePageRasterizedEvent.
            DocsError("ImageRendered")
        End Try
    End Sub
    ''' <summary>
    ''' Err.Description is read first, before any other call can reset it. The error goes to the
    ''' message log when a message is present and is always reported through SystemError, labelled
    ''' with the class and procedure.
    ''' </summary>
    Private Sub DocsError(FromProc As String)
        Dim ErrorMessage As String = Err.Description
        'POST ERROR TO ADMIN
        If Not EMessage Is Nothing Then
            EMessage.AddLog($"{ErrorMessage} From {FromProc}", True, False)
        End If
        SystemError($"clsPDFToImage.{FromProc}", ErrorMessage)
    End Sub

End Class
