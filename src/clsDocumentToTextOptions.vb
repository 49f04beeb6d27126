Imports UnDotNet.HtmlToText
''' <summary>
''' Holds both the request and the result of one document-to-text conversion. The request is the
''' input path or bytes, the password and the flags. The result is Success, OutputText,
''' OutputSubject and ErrorMessage.
''' </summary>
Public Class clsDocumentToTextOptions

    ''' <summary>
    ''' Document file path
    ''' </summary>
    ''' <returns></returns>
    Public Property InputDocument As String = ""
    ''' <summary>
    ''' Document content. Will take precendence over the InputDocument property if bothe are provided.
    ''' </summary>
    ''' <returns></returns>
    Public Property InputContent As Byte()
    ''' <summary>
    ''' Password for PDF document
    ''' </summary>
    ''' <returns></returns>
    Public Property Password As String = ""
    Public Property PDFFormData As Boolean
    Public Property PDFFormAsJson As Boolean
    Public Property PDFReadingOrder As Boolean
    Public Property PDFUseQPDF As Boolean
    Public Property PDFUseQPDFUnformatted As Boolean
    Public Property PDFUseQPDFTrim As Boolean
    Public Property PDFCSV As Boolean
    ''' <summary>
    ''' Use OCR on the page image
    ''' </summary>
    ''' <returns></returns>
    Public Property PDFImageOnlyOCR As Boolean
    ''' <summary>
    ''' Flags if being used for knowledge base creation. If so the output will include page markers
    ''' </summary>
    ''' <returns></returns>
    Public Property ForKnowledgeBase As Boolean
    Public Property HTMLToMarkdown As Boolean
    Public Property HTMLBaseURL As String = ""
    Public Property RemoveRepeatedBlankLines As Boolean
    Public Property AddPageMarkers As Boolean
    ''' <summary>
    ''' Indicates whether or not the attempt was made and succeeded
    ''' </summary>
    ''' <returns></returns>
    Public Property Success As Boolean
    ''' <summary>
    ''' Output of the operation
    ''' </summary>
    ''' <returns></returns>
    Public Property OutputText As String = ""
    ''' <summary>
    ''' Document subject (if it has one and the conversion method supports it)
    ''' </summary>
    ''' <returns></returns>
    Public Property OutputSubject As String = ""
    ''' <summary>
    ''' If not successful, this will contain the error message
    ''' </summary>
    ''' <returns></returns>
    Public Property ErrorMessage As String = ""
    ''' <summary>
    ''' Range of pages input
    ''' </summary>
    Public Property PageRange() As String
        Get
            Return strPageRange
        End Get
        Set(ByVal value As String)
            ' The raw text is stored before parsing, so PageRange returns exactly what was set
            ' even when parsing fails. Setting Nothing throws on Length, and the Catch turns that
            ' into UsesPages False.
            strPageRange = value
            Try
                ' An empty value leaves FromPage, ToPage and UsesPages as they were.
                If strPageRange.Length > 0 Then
                    If strPageRange.Contains("-") Then
                        Dim arrPageRange As List(Of String) = strPageRange.SplitToList("-")
                        If arrPageRange IsNot Nothing Then
                            If arrPageRange.Count >= 0 Then
                                ' Example: "3-7" gives FromPage 3 and ToPage 7.
                                intFromPage = arrPageRange(0).IntFromString
                                If arrPageRange.Count >= 1 Then intToPage = arrPageRange(1).IntFromString
                            End If
                            If intToPage > 0 Then
                                ' A reversed range such as "7-3" keeps FromPage 7 and clears
                                ' ToPage to 0.
                                If intToPage < intFromPage Then intToPage = 0
                            End If
                        End If
                    ElseIf strPageRange.Length > 0 Then
                        ' Example: a single page such as "5" gives FromPage 5 and ToPage 5.
                        intFromPage = strPageRange.IntFromString
                        intToPage = strPageRange.IntFromString
                        ' A single value that yields 0 becomes FromPage 1 with ToPage 0.
                        If intFromPage = 0 Then intFromPage = 1
                        If intToPage < intFromPage Then intToPage = 0
                    End If
                    ' Any non-empty value parsed without an exception sets UsesPages, including
                    ' values that yield page 0.
                    blnUsesPages = True
                End If
            Catch
                blnUsesPages = False
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Get a formatted error log for this operation
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ErrorLog As String
        Get
            ' InputDocument is empty when only InputContent was given, which leaves the name blank
            ' in this message.
            Return $"Could not convert {InputDocument} to text: {ErrorMessage}"
        End Get
    End Property
    ''' <summary>
    ''' If successful, returns a meesage for the log
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SuccessLog As String
        Get
            ' The wording depends only on PDFFormData, not on which other options were used.
            If PDFFormData Then
                Return $"Document {InputDocument} Converted To Form Data"
            Else
                Return $"Document {InputDocument} Converted To Text"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gets the first page of a range of pages
    ''' </summary>
    Public ReadOnly Property FromPage() As Integer
        Get
            Return intFromPage
        End Get
    End Property
    ''' <summary>
    ''' Gets the last page of a range of pages
    ''' </summary>
    Public ReadOnly Property ToPage() As Integer
        Get
            Return intToPage
        End Get
    End Property
    ''' <summary>
    ''' Indicates that pages were used
    ''' </summary>
    Public ReadOnly Property UsesPages() As Boolean
        Get
            Return blnUsesPages
        End Get
    End Property

#Region "Private Members"
    Private strPageRange As String = ""
    Private intFromPage As Integer
    Private intToPage As Integer
    Private blnUsesPages As Boolean
#End Region
End Class
