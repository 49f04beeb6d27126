Imports System.Text
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor

Namespace Global.ThinkAutomationQPDF
    ''' <summary>
    ''' Extracts the text of a PDF held in memory, page by page, on PdfPig. Errors are kept in
    ''' LastError and LastOperationSuccess rather than thrown.
    ''' </summary>
    Public Class clsQuickPDF
        Public Enum TextExtractOption
            ''' <summary>Lines rebuilt from the words' positions, with gaps kept as spaces.</summary>
            FormattedText
            ''' <summary>Text in the order the page draws it.</summary>
            UnformattedText
        End Enum

        Public Property PDFData As Byte()
        Public Property Password As String = ""
        Public Property ExtractOptions As TextExtractOption = TextExtractOption.FormattedText
        ''' <summary>Trims each line and drops blank ones.</summary>
        Public Property TrimTextBlocks As Boolean
        ''' <summary>Adds "&lt;EndPage&gt;n&lt;/EndPage&gt;" after each page when more than one page is read.</summary>
        Public Property AddPageMarkers As Boolean
        ''' <summary>First page to read, from 1. 0 reads from the first page.</summary>
        Public Property FromPage As Integer
        ''' <summary>Last page to read. 0 reads to the last page.</summary>
        Public Property ToPage As Integer
        Public ReadOnly Property Initialized As Boolean
        Public ReadOnly Property LastOperationSuccess As Boolean
        Public ReadOnly Property LastError As String = ""

        ''' <summary>
        ''' The engine is managed code, so there is nothing to load from the application folder and
        ''' it is always initialized.
        ''' </summary>
        Public Sub New(ApplicationRoot As String)
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Returns the text of pages FromPage to ToPage of PDFData, or "" when the document cannot
        ''' be read (LastError then says why).
        ''' </summary>
        Public Function GetTextFromBinary() As String
            _LastOperationSuccess = False
            _LastError = ""
            Try
                If PDFData Is Nothing OrElse PDFData.Length = 0 Then
                    _LastError = "No PDF data"
                    Return ""
                End If
                Dim Options As New ParsingOptions
                If Not String.IsNullOrEmpty(Password) Then Options.Password = Password
                Dim Result As New StringBuilder
                Using Document = PdfDocument.Open(PDFData, Options)
                    Dim FirstPage As Integer = Math.Max(FromPage, 1)
                    Dim LastPage As Integer = If(ToPage <= 0 OrElse ToPage > Document.NumberOfPages, Document.NumberOfPages, ToPage)
                    Dim PageIndex As Integer
                    For PageNumber As Integer = FirstPage To LastPage
                        PageIndex += 1
                        Dim PageText As String = PageTextFor(Document.GetPage(PageNumber))
                        If TrimTextBlocks Then
                            PageText = String.Join(vbCrLf, PageText.Split({vbCrLf, vbLf}, StringSplitOptions.None).Select(Function(Line) Line.Trim).Where(Function(Line) Line.Length > 0))
                        End If
                        Result.AppendLine(PageText)
                        If AddPageMarkers AndAlso LastPage > FirstPage Then Result.AppendLine($"<EndPage>{PageIndex}</EndPage>")
                    Next
                End Using
                _LastOperationSuccess = True
                Return Result.ToString
            Catch ex As Exception
                _LastError = ex.Message
                Return ""
            End Try
        End Function

        Private Function PageTextFor(Page As Page) As String
            If ExtractOptions = TextExtractOption.UnformattedText Then Return ContentOrderTextExtractor.GetText(Page)
            ' Words are grouped into lines by their baseline, top to bottom, then placed left to
            ' right with as many spaces as the gap between them holds.
            Dim Lines As New List(Of List(Of Word))
            For Each PageWord In Page.GetWords().OrderByDescending(Function(W) W.BoundingBox.Bottom)
                Dim Line = Lines.FirstOrDefault(Function(L) Math.Abs(L(0).BoundingBox.Bottom - PageWord.BoundingBox.Bottom) < Math.Max(PageWord.BoundingBox.Height, 1) / 2)
                If Line Is Nothing Then
                    Lines.Add(New List(Of Word) From {PageWord})
                Else
                    Line.Add(PageWord)
                End If
            Next
            Dim Text As New StringBuilder
            For Each Line In Lines
                Dim LineText As New StringBuilder
                Dim LastRight As Double = 0
                For Each LineWord In Line.OrderBy(Function(W) W.BoundingBox.Left)
                    Dim CharWidth As Double = Math.Max(LineWord.BoundingBox.Width / Math.Max(LineWord.Text.Length, 1), 1)
                    Dim Spaces As Integer = CInt(Math.Round((LineWord.BoundingBox.Left - LastRight) / CharWidth))
                    If LineText.Length > 0 Then Spaces = Math.Max(Spaces, 1) Else Spaces = Math.Max(Spaces, 0)
                    LineText.Append(" "c, Spaces).Append(LineWord.Text)
                    LastRight = LineWord.BoundingBox.Right
                Next
                Text.AppendLine(LineText.ToString)
            Next
            Return Text.ToString
        End Function
    End Class
End Namespace
