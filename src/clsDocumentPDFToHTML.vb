''' <summary>
''' Class to PDF To HTML.
''' </summary>
Public Class clsDocumentPDFToHTML
    'Task: HTML To PDF
    Public Function HTMLToPDF(HTML As String, OutputDocument As String) As Boolean
        Try
            Dim Converter As New HiQPdf.HtmlToPdf
            Converter.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
            Converter.ConvertHtmlToFile(HTML, Nothing, OutputDocument)
            Return True
        Catch
            ' Any failure returns False, and the exception text is not kept.
            Return False
        End Try
    End Function
    'Task: PDF to HTML
    'Page range format is from-to. To excludes is specified. If it is not From it converts all pages
    Public Function PDFToHTML(PDFFile As String, Optional PageRange As String = "", Optional Password As String = "") As List(Of String)
        Try
            'Get the page range
            Dim FromPage As Integer = 1
            ' A ToPage of 0 is passed when no end page applies. For example, "3-5" gives 3 to 5,
            ' "5-3" gives 5 with ToPage 0, "4" gives 4 to 4, and "0" gives 1 with ToPage 0.
            Dim ToPage As Integer = 0
            If PageRange.Length > 0 Then
                If PageRange.Contains("-") Then
                    Dim PageNumbers = PageRange.SplitToList("-", False)
                    If Not PageNumbers Is Nothing Then
                        If PageNumbers.Count >= 0 Then
                            FromPage = PageNumbers(0).IntFromString
                            If PageNumbers.Count >= 1 Then
                                ToPage = PageNumbers(1).IntFromString
                            End If
                        End If
                        If ToPage > 0 AndAlso ToPage < FromPage Then
                            ToPage = 0
                        End If
                    End If
                ElseIf PageRange.Length > 0 Then
                    FromPage = PageRange.IntFromString
                    ToPage = PageRange.IntFromString
                    If FromPage = 0 Then FromPage = 1
                    If ToPage < FromPage Then ToPage = 0
                End If
            End If
            Dim Converter As New HiQPdf.PdfToHtml
            Converter.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
            'Add PDF Password if it exists
            If Password.Length > 0 Then
                Converter.UserPassword = Password
            End If
            Dim HtmlCode = Converter.ConvertToHtml(PDFFile, FromPage, ToPage)
            Dim HTMLs As New List(Of String)
            If Not HtmlCode Is Nothing Then
                For Each PageData In HtmlCode
                    'Convert each page
                    Dim Page = PageData.HtmlCode
                    ' Pages with empty HTML are left out, so list positions may not match page
                    ' numbers.
                    If Not String.IsNullOrEmpty(Page) Then
                        'Make sure it starts at the doctype
                        Dim Pos = Page.IndexOf("<!DOCTYPE")
                        If Not Pos = -1 Then
                            Page = Page.Substring(Pos)
                        End If
                        'Add this page
                        HTMLs.Add(Page)
                    End If
                Next
            End If
            Return HTMLs
        Catch
            ' Nothing signals failure. An empty list means the conversion ran but produced no page
            ' text.
            Return Nothing
        End Try
    End Function
End Class
