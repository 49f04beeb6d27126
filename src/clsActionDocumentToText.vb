''' <summary>
''' Holds the settings of a document-to-text action: PDF extraction switches, page-marker and
''' blank-line options, and the AssignTo target. It also builds the marked-up description shown for
''' the action, and it serializes to JSON for display or storage.
''' </summary>
Public Class clsActionDocumentToText
  Public Property _id As String
  Public Property ClassName As String = "DocumentToText"
  Public Property ClassDesc As String = "Convert Document To Text"
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public Property ClassGroup As String = "Documents"
  Public Property Files As clsActionFileSelection
  Public Property PDFFormData As Boolean
  Public Property PDFReadingOrder As Boolean
  Public Property PDFToCSV As Boolean
  Public Property PDFUseQPDF As Boolean
  Public Property PDFUseQPDFUnformatted As Boolean
  Public Property PDFUseQPDFTrim As Boolean
  Public Property PDFImageOnlyOCR As Boolean
  Public Property RemoveRepeatedBlankLines As Boolean
  Public Property AddPageMarkers As Boolean
  Public Property AsJson As Boolean
  Public Property AssignTo As String = ""
  ''' <summary>
  ''' Each instance gets a new key and an empty file selection.
  ''' </summary>
  Public Sub New()
    _id = UniqueKey()
    Files = New clsActionFileSelection
  End Sub
  <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
  Public ReadOnly Property ActionDescription As String
    Get
      Dim sbResult As String = Files.ActionDescription
      ' The Json tag is nested inside the form-data check, so AsJson alone adds nothing to the
      ' description.
      If Me.PDFFormData = True Then
        sbResult &= MarkUp("(PDF Files Return Form Data)", Theme.SyntaxColor.Param2, False)
        If Me.AsJson Then
          sbResult &= MarkUp("(Json)", Theme.SyntaxColor.Param3, False)
        End If
      End If
      sbResult &=
             MarkUpAssignTo(AssignTo, "Assign To")
      Return sbResult
    End Get
  End Property


  ''' <summary>
  ''' ClassGroup and ActionDescription are left out by their JsonIgnore attributes.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
  End Function
End Class
