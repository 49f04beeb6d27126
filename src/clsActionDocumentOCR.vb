Imports System.Drawing

Imports GemBox.Pdf
Imports GemBox.Pdf.Content

''' <summary>
''' Runs the Tesseract executable on one image, or on every page of a PDF, and keeps the recognized
''' text, error text and success flag on the instance. Execute checks the input file and the
''' Tesseract install first. For a PDF it renders each page to a temporary TIFF with GemBox.Pdf,
''' runs OCR on each page and joins the page texts. OCR can run an orientation pass first and rotate
''' the image in place, then runs recognition with arguments built by the default CommandLine
''' property. Only the settings are serialized; the result properties are excluded.
''' </summary>
Public Class clsActionDocumentOCR
  Public Property _id As String
  Public Property ClassName As String = "DocumentOCR"
  Public Property ClassDesc As String = "Convert Image To Text Using OCR"
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public Property ClassGroup As String = "Documents"
  Public Property Files As clsActionFileSelection
  ''' <summary>
  ''' When set, CommandLine adds preserve_interword_spaces=1 so Tesseract keeps runs of spaces
  ''' between words.
  ''' </summary>
  Public Property PreserveLayout As Boolean = True
  Public Property AddPageMarkers As Boolean
  Public Property AutoRotate As Boolean
  ''' <summary>
  ''' A value of 0 makes CommandLine return only the orientation-detection arguments, so recognition
  ''' returns detection text rather than page text.
  ''' </summary>
  Public Property Psm As Integer = 3
  ''' <summary>
  ''' 1 appends the hocr config and 2 appends tsv, which OCR then turns into comma-separated text;
  ''' any other value gives plain text.
  ''' </summary>
  Public Property OutputType As Integer
  Public Property Lang As String = "eng"
  Public Property AssignTo As String = ""
  ''' <summary>
  ''' These hold the results of the last Execute and are left out of JSON and LiteDB, so only
  ''' settings are stored.
  ''' </summary>
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public Property OutputText As String = ""
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public Property ErrorMessage As String = ""
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public Property Success As Boolean
  ''' <summary>
  ''' Each new action gets its own key and an empty file selection, so ActionDescription can read
  ''' Files straight away.
  ''' </summary>
  Public Sub New()
    _id = UniqueKey()
    Files = New clsActionFileSelection
  End Sub
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public ReadOnly Property ActionDescription As String
    Get
      Return Files.ActionDescription &
             MarkUpAssignTo(AssignTo, "Assign To")
    End Get
  End Property
  ''' <summary>
  ''' The arguments for a recognition run with defaults are the quoted file, stdout, -l eng, the
  ''' interword-space option, --psm 3, --oem 3 and the tessdata folder under TesseractRoot; stdout
  ''' makes Tesseract write to standard output, which OCR reads.
  ''' </summary>
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Default Public ReadOnly Property [CommandLine](ImageFileName As String, Optional Detect As Boolean = False) As String
    Get
      ' The detection form has no language or tessdata folder.
      If Detect = True Or Psm = 0 Then Return ImageFileName.EncloseInQuotes & " stdout --psm 0"
      Dim sbResult As String = $"{ImageFileName.EncloseInQuotes} stdout -l {Lang}"
      If Me.PreserveLayout Then sbResult &= " -c preserve_interword_spaces=1"
      sbResult &= $" --psm {Psm}"
      sbResult &= " --oem 3"
      ' TesseractRoot is joined directly to tessdata here and to tesseract.exe in Execute, so it
      ' is expected to end with a path separator.
      sbResult &= $" --tessdata-dir ""{LocalSettings.TesseractRoot}tessdata"""
      Select Case Me.OutputType
        Case 1 'hOCR
          sbResult &= " hocr"
        Case 2 'Tsv
          sbResult &= " tsv"
      End Select
      Return sbResult
    End Get
  End Property
  ''' <summary>
  ''' Each read of this property runs the whole OCR again and first clears the previous results.
  ''' </summary>
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public ReadOnly Property Execute(ImageFileName As String) As Boolean
    Get
      Try
        ErrorMessage = ""
        OutputText = ""
        Success = False
        If String.IsNullOrEmpty(ImageFileName) Then
          ErrorMessage = "No image file specified"
          Return False
        End If
        If IO.File.Exists(ImageFileName) = False Then
          ErrorMessage = $"{ImageFileName} does not exist"
          Return False
        End If
        Dim sPath = LocalSettings.TesseractRoot
        ' An empty TesseractRoot is treated as Tesseract not being set up.
        If sPath.Length = 0 Then
          ErrorMessage = $"Tesseract is not installed"
          Return False
        End If

        Dim sProcess = $"{sPath}tesseract.exe"
        If IO.File.Exists(sProcess) = False Then
          ErrorMessage = $"Tesseract is not installed"
          Return False
        End If

        If ImageFileName.FileNameExtension = "pdf" Then
          Dim ListOfPages = PDFSavePagesToTiffImages(ImageFileName)
          ' ErrorMessage has already been set by the page renderer when it returns Nothing.
          If ListOfPages Is Nothing Then Return False
          Dim PageCt As Integer
          Dim PageCount As Integer = ListOfPages.Count
          Dim sb As New System.Text.StringBuilder
          ' Turns on the orientation pass for every page, and the setting stays on the instance
          ' afterwards.
          Me.AutoRotate = True 'By default auto-rotate PDFs
          For Each PageFile In ListOfPages
            ImageFileName = PageFile 'Since existing code uses ImageFileName from here
            'Putting the save to disk step in because also passing the selected pages to tesseract DOES NOT WORK when 
            ' the selected pages have name that would normaly occour lexically before those that are selected, 
            ' Vis. selected pages 10-20 do not work, but 20-30 work just fine.  I verified they exist, it simply fails 
            ' with ignoring all pages 1-20, returning no output.  This has now been overcome and never again!
            If OCR(sProcess, ImageFileName) Then
              ' A page with no text is skipped and does not advance PageCt, so if page 1 is blank
              ' and page 2 has text, the first marker reads 1; markers appear only when more than
              ' one page was rendered.
              If String.IsNullOrEmpty(OutputText) = False Then
                PageCt += 1
                sb.AppendLine(OutputText)
                If Me.AddPageMarkers = True AndAlso PageCount > 1 Then sb.AppendLine($"<EndPage>{PageCt}</EndPage>")
                sb.AppendLine()
              End If
            Else
              ' The first page whose OCR fails stops the loop, leaving that run's ErrorMessage.
              Return False
            End If
            ' The page's temporary TIFF is deleted once it has been read.
            KillFile(ImageFileName)
          Next
          Me.OutputText = sb.ToString.Trim
          ' Success is the value from the last page's OCR run; with no pages it stays False from
          ' the reset above.
          Return Me.Success
        End If
        Return OCR(sProcess, ImageFileName)
      Catch
        ErrorMessage = Err.Description
        Me.Success = False
        Return False
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Runs Tesseract on one image and sets OutputText, ErrorMessage and Success, first running the
  ''' orientation pass when AutoRotate is on.
  ''' </summary>
  Private Function OCR(ProcessName As String, ImageFileName As String) As Boolean
    Try
      OutputText = ""
      If Me.AutoRotate Then
        Dim oDetectInfo = New ProcessStartInfo(ProcessName)
        oDetectInfo.CreateNoWindow = True
        oDetectInfo.Arguments = Me.CommandLine(ImageFileName, True)
        oDetectInfo.RedirectStandardOutput = True
        oDetectInfo.RedirectStandardError = True
        oDetectInfo.UseShellExecute = False
        oDetectInfo.StandardErrorEncoding = System.Text.Encoding.UTF8
        oDetectInfo.StandardOutputEncoding = System.Text.Encoding.UTF8
        Dim oDetectProc As New Process
        oDetectProc.StartInfo = oDetectInfo
        oDetectProc.Start()
        Dim OutputText As String = oDetectProc.StandardOutput.ReadToEnd
        ErrorMessage = oDetectProc.StandardError.ReadToEnd()
        oDetectProc.WaitForExit()
        If OutputText.Length > 0 Then
          ' The detection output gives lines such as Rotate: 90 and Orientation confidence: 7.5;
          ' these would rotate the image by 90, while a confidence of 5 or less leaves the image
          ' as it is.
          Dim Orientation = OutputText.TrimAfter("Rotate:").ExtractToEndOfLine.IntFromString
          Dim Confidence = OutputText.TrimAfter("Orientation confidence:").ExtractToEndOfLine.SngFromString
          If Orientation <> 0 And Confidence > 5 Then
            ' The image is overwritten at its own path, so a non-PDF input file is changed on
            ' disk.
            RotateImage(ImageFileName, ImageFileName, Orientation)
          End If
        End If
      End If
      Dim oInfo = New ProcessStartInfo(ProcessName)
      oInfo.CreateNoWindow = True
      oInfo.Arguments = Me.CommandLine(ImageFileName)
      oInfo.RedirectStandardOutput = True
      oInfo.RedirectStandardError = True
      oInfo.UseShellExecute = False
      oInfo.StandardErrorEncoding = System.Text.Encoding.UTF8
      oInfo.StandardOutputEncoding = System.Text.Encoding.UTF8
      Dim oProc As New Process
      oProc.StartInfo = oInfo
      oProc.Start()
      Me.OutputText = oProc.StandardOutput.ReadToEnd    ' Get process output
      Me.ErrorMessage = oProc.StandardError.ReadToEnd()
      oProc.WaitForExit()
      ' The run fails only when there is error text and no output; error text alongside output
      ' still counts as success.
      If String.IsNullOrEmpty(ErrorMessage) = False And String.IsNullOrEmpty(OutputText) = True Then
        Me.Success = False
      Else
        Me.Success = True
        If String.IsNullOrEmpty(OutputText) = False Then
          ' The TSV is loaded with tab as the delimiter, then saved again with commas.
          If Me.OutputType = 2 Then 'tsv
            Dim csv As New Chilkat.Csv
            csv.Delimiter = vbTab
            csv.LoadFromString(OutputText)
            csv.Delimiter = ","
            OutputText = csv.SaveToString.Trim
          End If
        End If
      End If
      Return Me.Success
    Catch
      ErrorMessage = Err.Description
      Success = False
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Only 90, 180 and 270 rotate the image; any other value re-saves it unrotated, and any error
  ''' leaves the file as it was.
  ''' </summary>
  Public Sub RotateImage(inputPath As String, outputPath As String, rotate As Integer)
    Try
      Dim flipType = RotateFlipType.RotateNoneFlipNone
      Select Case rotate
        Case 90
          flipType = RotateFlipType.Rotate90FlipNone
        Case 180
          flipType = RotateFlipType.Rotate180FlipNone
        Case 270
          flipType = RotateFlipType.Rotate270FlipNone
      End Select
      ' The bytes are read into memory before decoding, so the file is not held open and the
      ' output path can be the same as the input path.
      Using ms As New IO.MemoryStream(IO.File.ReadAllBytes(inputPath))
        Using bmp = System.Drawing.Image.FromStream(ms)
          bmp.RotateFlip(flipType)
          bmp.Save(outputPath, bmp.RawFormat)
        End Using
      End Using

    Catch
    End Try
  End Sub
  ''' <summary>
  ''' Renders each PDF page to a TIFF in TempPath, in page order, and returns the paths; on failure
  ''' it returns Nothing with ErrorMessage set.
  ''' </summary>
  Private Function PDFSavePagesToTiffImages(PDFFile As String) As List(Of String)
    Try
      ComponentInfo.SetLicense("YOUR-GEMBOX-PDF-LICENSE-KEY")
      Dim LoadOptions = New PdfLoadOptions()
      ' Encrypted PDFs open with the password from the file selection.
      LoadOptions.Password = Me.Files.Password
      Dim PdfDocument = GemBox.Pdf.PdfDocument.Load(PDFFile, LoadOptions)

      Dim fname = PDFFile.NameFromPath.FileNameWithoutExtension
      Dim PageNo As Integer
      Dim PageCount As Integer
      Dim NewFile As String
      Dim NewFiles As New List(Of String)      'Bug with selecting files out of order so preserve file order this way
      Dim PdfPage As PdfPage
      Dim options = New ImageSaveOptions(ImageSaveFormat.Tiff)
      For PageNo = 0 To PdfDocument.Pages.Count - 1
        PdfPage = PdfDocument.Pages(PageNo)
        Dim content As PdfContentElementCollection = PdfPage.Content.Elements
        ' A page-sized rectangle filled with white (RGB 1,1,1 on a 0 to 1 scale) is added at the
        ' first content element, so it sits behind the page content as a white background.
        Dim PathElem = content.AddPath(content.First)
        PathElem.AddRectangle(0, 0, PdfPage.Size.Width, PdfPage.Size.Height)
        PathElem.Format.Fill.IsApplied = True
        PathElem.Format.Fill.Color = PdfColor.FromRgb(1, 1, 1)

        PageCount += 1
        ' Page 3 of report.pdf becomes report3.tiff in TempPath; any old file of that name is
        ' deleted first.
        NewFile = $"{LocalSettings.TempPath}{fname}{PageCount}.tiff"
        KillFile(NewFile)
        ' PageNumber is zero-based and makes each Save write only that one page.
        options.PageNumber = PageNo
        PdfDocument.Save(NewFile, options)
        NewFiles.Add(NewFile)
      Next
      PdfDocument.Close()
      PdfDocument = Nothing
      Return NewFiles
    Catch
      ErrorMessage = $"Unable to extract images from PDF: {Err.Description}"
      Return Nothing
    End Try
  End Function


  ''' <summary>
  ''' Produces the JSON of the settings; properties marked JsonIgnore are left out.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
  End Function
End Class
