''' <summary>
''' Holds the settings for one knowledge-store action (Update, Delete, Search or Get), which is
''' saved through Newtonsoft JSON and LiteDB. It renders those settings as a marked-up one-line
''' description, builds a LiteDB connection string to a fixed database file under the embedded store
''' path, and turns input files into plain text. FileContent and FileTitle share the private
''' strSubject field. FileContent clears it and then fills it from the converted document's subject,
''' so FileContent must run before FileTitle for that subject to win over a title built from the
''' file name. A Search operation opens the database read-only.
''' </summary>
Public Class clsActionBuiltInKnowledgeStore

    ''' <summary>
    ''' The constructor gives each new instance a fresh key from TGlobals.UniqueKey.
    ''' </summary>
    Public Property _id As String
    Public Property ClassName As String = "BuiltInKnowledgeStore"
    Public Property ClassDesc As String = "Embedded Knowledge Store"
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Data"

    Public Property CollectionName As String = "KnowledgeBase"
    Public Property Title As String = ""
    Public Property Tag As String = ""
    Public Property Body As String = ""

    Public Property ConvertFileName As String = ""
    Public Property Embeddings As Boolean
    ''' <summary>
    ''' ActionDescription and OpenReadOnly branch on this value; any value other than the four
    ''' handled names gets no operation-specific text.
    ''' </summary>
    Public Property Operation As String = "Update"
    Public Property SearchText As String = ""
    Public Property SearchSimilartyThreshold As Double = 0.75
    Public Property ReturnTop As Integer = 3

    ''' <summary>
    ''' The description shows 0 as Text and any other value as Json.
    ''' </summary>
    Public Property ReturnAs As Integer
    Public Property ReturnMaxCharacters As Integer = 20000
    Public Property ReturnMaxTokens As Integer = 8192

    Public Property AssignTo As String = ""
    Public Property AssignTopTitleTo As String = ""
    Public Property AssignTopTagTo As String = ""

    Public Sub New()
        Me._id = TGlobals.UniqueKey()
    End Sub

    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Every description opens with the collection name and then the operation; the Select
            ' Case below appends only operation-specific parts, and the Assign To part is appended
            ' for all operations.
            Dim strDesc As String = $"{TGlobals.MarkUp($"{Me.CollectionName}", TGlobals.Theme.SyntaxColor.Param1)}{TGlobals.MarkUp(Me.Operation)}"
            Select Case Me.Operation
                Case "Update"
                    strDesc &= $"{TGlobals.MarkUp("Title")}{TGlobals.MarkUp("=")}{TGlobals.MarkUp(Me.Title, TGlobals.Theme.SyntaxColor.Param3)}"
                    strDesc &= Me.ActionDescriptionBody & Me.ActionDescriptionEmbeddings
                Case "Delete"
                    strDesc &= $"{TGlobals.MarkUp("Title")}{TGlobals.MarkUp("=")}{TGlobals.MarkUp(Me.Title, TGlobals.Theme.SyntaxColor.Param3)}"
                Case "Search"
                    ' With SearchText "invoices", Embeddings True, ReturnTop 3 and ReturnAs 1, the
                    ' pieces appended in order are invoices, (With Embeddings), Return, 3, Most
                    ' Relevant, (Json).
                    strDesc &= $"{TGlobals.MarkUp(Me.SearchText, TGlobals.Theme.SyntaxColor.Param2)}{Me.ActionDescriptionEmbeddings}{TGlobals.MarkUp("Return")}{TGlobals.MarkUp(Me.ReturnTop.ToString, TGlobals.Theme.SyntaxColor.Param3)}{TGlobals.MarkUp("Most Relevant")}{TGlobals.MarkUp($"({IIf(ReturnAs = 0, "Text", "Json")})", TGlobals.Theme.SyntaxColor.Param3)}"
                    If String.IsNullOrEmpty(Me.AssignTopTitleTo) = False Then
                        strDesc &= TGlobals.MarkUpAssignTo("Assign Top Title To", Me.AssignTopTitleTo)
                    End If
                    If String.IsNullOrEmpty(Me.AssignTopTagTo) = False Then
                        strDesc &= TGlobals.MarkUpAssignTo("Assign Top Tag To", Me.AssignTopTagTo)
                    End If
                Case "Get"
                strDesc &= $"{TGlobals.MarkUp(Me.Title, TGlobals.Theme.SyntaxColor.Param2)}{TGlobals.MarkUp($"({IIf(ReturnAs = 0, "Text", "Json")})", TGlobals.Theme.SyntaxColor.Param3)}"
            End Select
            strDesc &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")

            Return strDesc

        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when embeddings are off, so callers can concatenate it without their
    ''' own check.
    ''' </summary>
    Private ReadOnly Property ActionDescriptionEmbeddings As String
        Get
            Dim strMarkUp As String
            If Me.Embeddings Then
                strMarkUp = TGlobals.MarkUp($"(With Embeddings)", TGlobals.Theme.SyntaxColor.Param3)
            Else
                strMarkUp = ""
            End If
            Return strMarkUp
        End Get
    End Property

    Private ReadOnly Property ActionDescriptionBody As String
        Get
            Dim strMarkUp As String
            ' A file name takes precedence over Body; the Body text appears only when
            ' ConvertFileName is empty.
            If Me.ConvertFileName.Length > 0 Then
                strMarkUp = TGlobals.MarkUp("File") & TGlobals.MarkUp(Me.ConvertFileName, TGlobals.Theme.SyntaxColor.Param2)
            Else
                strMarkUp = TGlobals.MarkUp(Me.Body, TGlobals.Theme.SyntaxColor.Param2)
            End If
            Return strMarkUp
        End Get
    End Property

    ''' <summary>
    ''' Helpers to get Database/Collection settings
    ''' </summary>
    ''' <remarks></remarks>

    Private strSubject As String = ""
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DatabaseName() As String
        Get
            ' The database file name is fixed, so every collection is kept in the same LiteDB
            ' file.
            Return "KnowledgeBase_Store"
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ConnectionString() As String
        Get
            ' For example, a store path of C:\Store\ with a Search operation gives
            ' Filename=C:\Store\KnowledgeBase_Store.db;Connection=shared;ReadOnly=true; and any
            ' other operation gives the same string without the ReadOnly part.
            Dim strConnectionString As String = $"Filename={DatabasePath};Connection=shared;"
            If OpenReadOnly Then strConnectionString &= "ReadOnly=true;"
            Return strConnectionString
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property OpenReadOnly() As Boolean
        Get
            Try
                Select Case Me.Operation
                    Case "Search"
                        Return True
                    Case Else
                        Return False
                End Select
            Catch
                Return False
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property EmbeddedStorePath() As String
        Get
            ' Reading this property creates the directory if it is missing, so reading
            ' DatabasePath or ConnectionString can touch the file system.
            Dim strPath As String = TGlobals.LocalSettings.EmbeddedStorePath
            strPath.CheckDirectoryExistsOrCreate()
            Return strPath
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DatabasePath() As String
        Get
            ' The path and file name are joined with no separator added, so the configured store
            ' path must already end with one.
            Return $"{Me.EmbeddedStorePath}{Me.DatabaseName}.db"
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property FileTitle(ByVal FileName As String) As String
        Get
            Try
                ' A subject cached by the last FileContent call is returned whatever FileName is
                ' passed here.
                If String.IsNullOrEmpty(strSubject) = False Then
                    Return strSubject
                Else
                    If String.IsNullOrEmpty(FileName) = False Then
                        ' Separators, hyphens and underscores become spaces before TrimInside
                        ' runs, so Q3_sales-report.pdf yields a title built from "Q3 sales
                        ' report".
                        Dim strS As String = FileName.NameFromPath.FileNameWithoutExtension.RemoveInvalidFileNameChars(" ").ReplaceCommonSeparators(" ").Replace("-", " ").Replace("_", " ").TrimInside
                        Return strS
                    Else
                        Return ""
                    End If
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property FileContent(ByVal FileName As String, Optional BaseURL As String = "") As String
        Get
            Try
                ' Clearing the cached subject first stops a subject from a previously read file
                ' from leaking into FileTitle.
                strSubject = ""

                If String.IsNullOrEmpty(FileName) = False AndAlso FileName.CheckFileExists Then
                    Dim strContent As String = ""

                    ' Text files are read directly and have their whitespace and blank lines
                    ' normalized; all other files depend on the extension list below.
                    If FileName.IsTextFile Then
                        strContent = FileName.ReadFileToString()
                        strContent = strContent.NormalizeWhiteSpace().RemoveRepeatedBlankLines
                    Else

                        Select Case FileName.FileNameExtension
                            ' Any extension not listed here leaves strContent empty, so the
                            ' property returns an empty string.
                            Case "pdf", "docx", "doc", "odt", "html", "htm", "rtf", "xlsx", "eml", "msg"

                                Dim _dtt As New clsDocumentToText
                                Dim _dttOptions As New clsDocumentToTextOptions
                                _dttOptions.InputDocument = FileName

                                'Set options - what do we want back from this request?
                                _dttOptions.PDFUseQPDF = False
                                ' Image-only PDF pages get OCR, and page markers are added to the
                                ' text for knowledge-base use.
                                _dttOptions.PDFImageOnlyOCR = True
                                _dttOptions.AddPageMarkers = True
                                _dttOptions.RemoveRepeatedBlankLines = True
                                _dttOptions.ForKnowledgeBase = True
                                _dttOptions.HTMLToMarkdown = True
                                ' HTML is converted to Markdown, and BaseURL is passed on as the
                                ' base address for it.
                                _dttOptions.HTMLBaseURL = BaseURL

                                _dtt.GetDocumentText(_dttOptions)

                                ' The subject is updated only when conversion succeeds and yields
                                ' text; otherwise the content stays empty.
                                If _dttOptions.Success AndAlso String.IsNullOrEmpty(_dttOptions.OutputText) = False Then
                                    strContent = _dttOptions.OutputText
                                    strSubject = _dttOptions.OutputSubject
                                End If

                        End Select

                    End If


                    ' Content is returned trimmed; whitespace-only content comes back as an empty
                    ' string.
                    If Not String.IsNullOrEmpty(strContent) AndAlso strContent.Length > 0 Then
                        Return strContent.Trim
                    End If

                End If

                'did not return content
                Return ""
            Catch
                ' A failure reading or converting the file returns an empty string, the same
                ' result as a file that does not exist.
                Return ""
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' ToString serializes the instance with the shared settings, which skips every property
        ' marked JsonIgnore.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function


End Class
