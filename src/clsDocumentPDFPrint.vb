Imports System.Drawing.Printing
''' <summary>
''' Class to print PDF files
''' </summary>
Public Class clsDocumentPDFPrint
    ''' <summary>
    ''' One printer object is kept per instance, so its settings carry over between calls.
    ''' </summary>
    Private PDFPrint As HiQPdf.PdfPrinter

    'Task: Print a PDF
    'Returns an error messages. Empty if successful
    Public Function Print(PDFFile As String, Password As String, PrinterToUse As String) As String
        Try
            'Load the printer once
            If PDFPrint Is Nothing Then
                ' Created on the first call only. Silent printing and zero margins are set once
                ' and reused.
                PDFPrint = New HiQPdf.PdfPrinter
                PDFPrint.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
                PDFPrint.SilentPrinting = True
                PDFPrint.PageSettings.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
            End If
            'This only needs to be set once
            If PDFPrint.PrinterSettings.PrinterName <> PrinterToUse Then
                'This printer has changed
                PDFPrint.PrinterSettings.PrinterName = PrinterToUse
                ' Validity is checked only when the printer name changes. Later calls with the
                ' same name skip this check.
                If Not PDFPrint.PrinterSettings.IsValid Then
                    Return "Printer is invalid or not available"
                End If
            End If
            'Add PDF Password if it exists
            PDFPrint.UserPassword = Password
            ' The password is assigned on every call, so an empty one replaces the previous file's
            ' password.
            PDFPrint.PrintPdf(PDFFile)
            Return ""

        Catch
            Return Err.Description
        End Try
    End Function
End Class
