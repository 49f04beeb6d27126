' Stand-in for GemBox.Pdf (not served here): PDF files are read with PdfPig (pages, words with their
' font, size, colour and bounds, form fields). Rendering pages to images is a renderer's work: saving
' as an image writes blank white pages of each page's size.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports GemBox.Pdf.Content
Imports GemBox.Pdf.Forms

Namespace GemBox.Pdf

    Public NotInheritable Class ComponentInfo
        ''' <summary>Takes no key: the stand-in works the same without one.</summary>
        Public Shared Sub SetLicense(serialKey As String)
        End Sub
    End Class

    Public Class PdfLoadOptions
        Public Property Password As String
        Public Property [ReadOnly] As Boolean
    End Class

    Public Enum ImageSaveFormat
        Png
        Jpeg
        Bmp
        Gif
        Tiff
        Wmp
    End Enum

    Public Enum PixelFormat
        [Default]
        Format8bppGrayScale
    End Enum

    Public Enum TiffCompression
        [Default]
        None
        Ccitt3
        Ccitt4
        Lzw
        Rle
        Zip
    End Enum

    Public Class ImageSaveOptions
        Public Sub New()
        End Sub
        Public Sub New(format As ImageSaveFormat)
            Me.Format = format
        End Sub
        Public Property Format As ImageSaveFormat
        Public Property DpiX As Double = 96
        Public Property DpiY As Double = 96
        Public Property Width As Double
        Public Property Height As Double
        ''' <summary>Kept for the caller; blank white pages look the same in either format.</summary>
        Public Property PixelFormat As PixelFormat
        Public Property TiffCompression As TiffCompression
        Public Property PageNumber As Integer
        Public Property PageCount As Integer = 1
    End Class

    Public Class PdfSize
        Friend Sub New(PageWidth As Double, PageHeight As Double)
            Width = PageWidth
            Height = PageHeight
        End Sub
        Public ReadOnly Property Width As Double
        Public ReadOnly Property Height As Double
    End Class

    Public Class PdfDocument
        Implements IDisposable

        Private Source As UglyToad.PdfPig.PdfDocument
        Private ReadOnly PageList As New List(Of PdfPage)
        Private FormFields As PdfInteractiveForm

        Public Shared Function Load(path As String, options As PdfLoadOptions) As PdfDocument
            Return Load(New MemoryStream(File.ReadAllBytes(path)), options)
        End Function

        Public Shared Function Load(stream As Stream, options As PdfLoadOptions) As PdfDocument
            Dim Parsing As New UglyToad.PdfPig.ParsingOptions
            If options IsNot Nothing AndAlso Not String.IsNullOrEmpty(options.Password) Then Parsing.Password = options.Password
            Dim Result As New PdfDocument
            Result.Source = UglyToad.PdfPig.PdfDocument.Open(stream, Parsing)
            For Number As Integer = 1 To Result.Source.NumberOfPages
                Result.PageList.Add(New PdfPage(Result.Source, Number))
            Next
            Return Result
        End Function

        Public ReadOnly Property Pages As List(Of PdfPage)
            Get
                Return PageList
            End Get
        End Property

        Public ReadOnly Property Form As PdfInteractiveForm
            Get
                If FormFields Is Nothing Then FormFields = New PdfInteractiveForm(Source)
                Return FormFields
            End Get
        End Property

        ''' <summary>
        ''' Writes PageCount pages from PageNumber (0-based) as blank white images of the page size at
        ''' the given resolution, or of Width and Height when set. More than one page needs TIFF and
        ''' gives one multi-frame file.
        ''' </summary>
        Public Sub Save(path As String, options As ImageSaveOptions)
            Dim LastPage As Integer = CInt(Math.Min(CLng(options.PageNumber) + Math.Max(options.PageCount, 1) - 1, PageList.Count - 1))
            If options.PageNumber < 0 OrElse options.PageNumber >= PageList.Count Then Throw New ArgumentOutOfRangeException(NameOf(options.PageNumber))
            Dim Frames As New List(Of Bitmap)
            Try
                For Index As Integer = options.PageNumber To LastPage
                    Dim Size = PageList(Index).Size
                    Dim PixelWidth As Integer = CInt(If(options.Width > 0, options.Width, Size.Width * options.DpiX / 72))
                    Dim PixelHeight As Integer = CInt(If(options.Height > 0, options.Height, Size.Height * options.DpiY / 72))
                    Dim Frame As New Bitmap(Math.Max(PixelWidth, 1), Math.Max(PixelHeight, 1))
                    Frame.SetResolution(CSng(options.DpiX), CSng(options.DpiY))
                    Using Canvas = Graphics.FromImage(Frame)
                        Canvas.Clear(Color.White)
                    End Using
                    Frames.Add(Frame)
                Next
                If Frames.Count = 1 AndAlso options.Format <> ImageSaveFormat.Tiff Then
                    Frames(0).Save(path, GdiFormat(options.Format))
                    Return
                End If
                If options.Format <> ImageSaveFormat.Tiff Then Throw New NotSupportedException("Only TIFF images can hold more than one page.")
                Dim Codec = ImageCodecInfo.GetImageEncoders.First(Function(C) C.FormatID = ImageFormat.Tiff.Guid)
                Dim Parameters As New EncoderParameters(2)
                Parameters.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(If(Frames.Count > 1, EncoderValue.MultiFrame, EncoderValue.LastFrame)))
                Parameters.Param(1) = New EncoderParameter(Encoder.Compression, CLng(TiffCompressionValue(options.TiffCompression)))
                Frames(0).Save(path, Codec, Parameters)
                If Frames.Count > 1 Then
                    For Index As Integer = 1 To Frames.Count - 1
                        Parameters.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.FrameDimensionPage))
                        Frames(0).SaveAdd(Frames(Index), Parameters)
                    Next
                    Parameters.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.Flush))
                    Frames(0).SaveAdd(Parameters)
                End If
            Finally
                For Each Frame In Frames
                    Frame.Dispose()
                Next
            End Try
        End Sub

        Private Shared Function GdiFormat(Format As ImageSaveFormat) As ImageFormat
            Select Case Format
                Case ImageSaveFormat.Jpeg
                    Return ImageFormat.Jpeg
                Case ImageSaveFormat.Bmp
                    Return ImageFormat.Bmp
                Case ImageSaveFormat.Gif
                    Return ImageFormat.Gif
                Case ImageSaveFormat.Tiff
                    Return ImageFormat.Tiff
                Case ImageSaveFormat.Wmp
                    Throw New NotSupportedException("Windows Media Photo images are not supported.")
                Case Else
                    Return ImageFormat.Png
            End Select
        End Function

        Private Shared Function TiffCompressionValue(Compression As TiffCompression) As EncoderValue
            Select Case Compression
                Case TiffCompression.None
                    Return EncoderValue.CompressionNone
                Case TiffCompression.Ccitt3
                    Return EncoderValue.CompressionCCITT3
                Case TiffCompression.Ccitt4
                    Return EncoderValue.CompressionCCITT4
                Case TiffCompression.Rle
                    Return EncoderValue.CompressionRle
                Case Else
                    Return EncoderValue.CompressionLZW
            End Select
        End Function

        Public Sub Close()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Source IsNot Nothing Then Source.Dispose()
            Source = Nothing
        End Sub
    End Class

    Public Class PdfPage
        Private ReadOnly Source As UglyToad.PdfPig.PdfDocument
        Private ReadOnly Number As Integer
        Private PageContent As PdfContent

        Friend Sub New(Document As UglyToad.PdfPig.PdfDocument, PageNumber As Integer)
            Source = Document
            Number = PageNumber
            Dim Page = Document.GetPage(PageNumber)
            Size = New PdfSize(Page.Width, Page.Height)
        End Sub

        Public ReadOnly Property Size As PdfSize
        ''' <summary>PdfPig gives positions on the page already, so no further transform applies.</summary>
        Public ReadOnly Property Transform As PdfMatrix
            Get
                Return PdfMatrix.Identity
            End Get
        End Property

        Public ReadOnly Property Content As PdfContent
            Get
                If PageContent Is Nothing Then PageContent = New PdfContent(Source.GetPage(Number))
                Return PageContent
            End Get
        End Property
    End Class

End Namespace

Namespace GemBox.Pdf.Content

    Public Enum PdfContentElementType
        Text
        Path
    End Enum

    Public Enum PdfFontWeight
        Normal = 400
        Bold = 700
    End Enum

    Public Structure PdfQuad
        Public Sub New(LeftX As Double, BottomY As Double, RightX As Double, TopY As Double)
            Left = LeftX
            Bottom = BottomY
            Right = RightX
            Top = TopY
        End Sub
        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double
    End Structure

    Public Structure PdfMatrix
        Private ReadOnly M11, M12, M21, M22, OffsetX, OffsetY As Double
        Public Sub New(A As Double, B As Double, C As Double, D As Double, E As Double, F As Double)
            M11 = A : M12 = B : M21 = C : M22 = D : OffsetX = E : OffsetY = F
        End Sub
        Public Shared ReadOnly Property Identity As PdfMatrix
            Get
                Return New PdfMatrix(1, 0, 0, 1, 0, 0)
            End Get
        End Property
        ''' <summary>Maps the quad's corners through the matrix and takes their bounds.</summary>
        Public Sub Transform(ByRef quad As PdfQuad)
            Dim Xs As New List(Of Double)
            Dim Ys As New List(Of Double)
            For Each Corner In {New Double() {quad.Left, quad.Bottom}, New Double() {quad.Right, quad.Bottom}, New Double() {quad.Left, quad.Top}, New Double() {quad.Right, quad.Top}}
                Xs.Add(Corner(0) * M11 + Corner(1) * M21 + OffsetX)
                Ys.Add(Corner(0) * M12 + Corner(1) * M22 + OffsetY)
            Next
            quad = New PdfQuad(Xs.Min, Ys.Min, Xs.Max, Ys.Max)
        End Sub
    End Structure

    Public Class PdfColor
        Private ReadOnly Rgb As Double()
        Private Sub New(Values As Double())
            Rgb = Values
        End Sub
        Public Shared Function FromRgb(red As Double, green As Double, blue As Double) As PdfColor
            Return New PdfColor({red, green, blue})
        End Function
        Friend Shared Function FromPdfPig(Color As UglyToad.PdfPig.Graphics.Colors.IColor) As PdfColor
            If Color Is Nothing Then Return New PdfColor(Nothing)
            Try
                Dim Values = Color.ToRGBValues()
                Return New PdfColor({Values.r, Values.g, Values.b})
            Catch ex As Exception
                Return New PdfColor(Nothing)
            End Try
        End Function
        ''' <summary>Components from 0 to 1; False for colours with no RGB form.</summary>
        Public Function TryGetRgb(ByRef red As Double, ByRef green As Double, ByRef blue As Double) As Boolean
            If Rgb Is Nothing Then Return False
            red = Rgb(0) : green = Rgb(1) : blue = Rgb(2)
            Return True
        End Function
    End Class

    Public Class PdfFontFamily
        Friend Sub New(FamilyName As String)
            Name = FamilyName
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class PdfFontFace
        Friend Sub New(FamilyName As String, FaceWeight As PdfFontWeight)
            Family = New PdfFontFamily(FamilyName)
            Weight = FaceWeight
        End Sub
        Public ReadOnly Property Family As PdfFontFamily
        Public ReadOnly Property Weight As PdfFontWeight
    End Class

    Public Class PdfFont
        Friend Sub New(FontFace As PdfFontFace, FontSize As Double)
            Face = FontFace
            Size = FontSize
        End Sub
        Public ReadOnly Property Face As PdfFontFace
        Public ReadOnly Property Size As Double
    End Class

    Public Class PdfTextFormat
        Public Property Font As PdfFont
    End Class

    Public Class PdfFill
        Public Property IsApplied As Boolean
        Public Property Color As PdfColor
    End Class

    Public Class PdfContentFormat
        Public ReadOnly Property Text As New PdfTextFormat
        Public ReadOnly Property Fill As New PdfFill
    End Class

    Public MustInherit Class PdfContentElement
        Public MustOverride ReadOnly Property ElementType As PdfContentElementType
        Public ReadOnly Property Format As New PdfContentFormat
    End Class

    ''' <summary>One word of the page with its font, size, fill colour and bounds.</summary>
    Public Class PdfTextContent
        Inherits PdfContentElement
        Private ReadOnly Text As String
        Friend Sub New(Word As UglyToad.PdfPig.Content.Word)
            Text = Word.Text
            Dim FirstLetter = Word.Letters(0)
            Dim Details = FirstLetter.FontDetails
            Dim FamilyName As String = If(Details?.Name, FirstLetter.FontName)
            ' Subset fonts are named like "ABCDEF+Arial"; the family is the part after the plus.
            If FamilyName IsNot Nothing AndAlso FamilyName.IndexOf("+"c) = 6 Then FamilyName = FamilyName.Substring(7)
            Format.Text.Font = New PdfFont(New PdfFontFace(FamilyName, If(Details IsNot Nothing AndAlso Details.IsBold, PdfFontWeight.Bold, PdfFontWeight.Normal)), FirstLetter.PointSize)
            Format.Fill.IsApplied = True
            Format.Fill.Color = PdfColor.FromPdfPig(FirstLetter.FillColor)
            Bounds = New PdfQuad(Word.BoundingBox.Left, Word.BoundingBox.Bottom, Word.BoundingBox.Right, Word.BoundingBox.Top)
        End Sub
        Public Overrides ReadOnly Property ElementType As PdfContentElementType
            Get
                Return PdfContentElementType.Text
            End Get
        End Property
        Public ReadOnly Property Bounds As PdfQuad
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class PdfPathContent
        Inherits PdfContentElement
        Friend ReadOnly Rectangles As New List(Of PdfQuad)
        Public Overrides ReadOnly Property ElementType As PdfContentElementType
            Get
                Return PdfContentElementType.Path
            End Get
        End Property
        Public Sub AddRectangle(x As Double, y As Double, width As Double, height As Double)
            Rectangles.Add(New PdfQuad(x, y, x + width, y + height))
        End Sub
    End Class

    Public Class PdfContent
        Friend Sub New(Page As UglyToad.PdfPig.Content.Page)
            Elements = New PdfContentElementCollection(Page.GetWords().Where(Function(W) W.Letters.Count > 0).Select(Function(W) CType(New PdfTextContent(W), PdfContentElement)))
        End Sub
        Public ReadOnly Property Elements As PdfContentElementCollection
    End Class

    Public Class PdfContentElementCollection
        Private ReadOnly Items As List(Of PdfContentElement)
        Friend Sub New(Elements As IEnumerable(Of PdfContentElement))
            Items = Elements.ToList
        End Sub
        Public ReadOnly Property First As PdfContentElement
            Get
                Return Items.FirstOrDefault
            End Get
        End Property
        ''' <summary>Adds an empty path before the given element (at the start when it is Nothing).</summary>
        Public Function AddPath(before As PdfContentElement) As PdfPathContent
            Dim Path As New PdfPathContent
            Items.Insert(Math.Max(Items.IndexOf(before), 0), Path)
            Return Path
        End Function
        ''' <summary>Every element, with the transform that places it on the page.</summary>
        Public Function All(transform As PdfMatrix) As PdfContentElementEnumerable
            Return New PdfContentElementEnumerable(Items, transform)
        End Function
    End Class

    Public Class PdfContentElementEnumerable
        Private ReadOnly Items As List(Of PdfContentElement)
        Private ReadOnly Transform As PdfMatrix
        Friend Sub New(Elements As List(Of PdfContentElement), Matrix As PdfMatrix)
            Items = Elements
            Transform = Matrix
        End Sub
        Public Function GetEnumerator() As PdfContentElementEnumerator
            Return New PdfContentElementEnumerator(Items, Transform)
        End Function
    End Class

    Public Class PdfContentElementEnumerator
        Private ReadOnly Items As List(Of PdfContentElement)
        Private Index As Integer = -1
        Friend Sub New(Elements As List(Of PdfContentElement), Matrix As PdfMatrix)
            Items = Elements
            Transform = Matrix
        End Sub
        Public ReadOnly Property Transform As PdfMatrix
        Public ReadOnly Property Current As PdfContentElement
            Get
                Return Items(Index)
            End Get
        End Property
        Public Function MoveNext() As Boolean
            Index += 1
            Return Index < Items.Count
        End Function
    End Class

End Namespace

Namespace GemBox.Pdf.Forms

    Public Enum PdfFieldType
        Button
        CheckBox
        RadioButton
        Text
        Dropdown
        ListBox
        Signature
    End Enum

    Public Class PdfField
        Public Property Name As String
        Public Property Value As Object
        Public Property DefaultValue As Object
        Public Property FieldType As PdfFieldType
    End Class

    Public Class PdfInteractiveForm
        Public ReadOnly Property Fields As New List(Of PdfField)

        Friend Sub New(Source As UglyToad.PdfPig.PdfDocument)
            Dim Form As UglyToad.PdfPig.AcroForms.AcroForm = Nothing
            If Not Source.TryGetForm(Form) Then Return
            For Each Field In UglyToad.PdfPig.AcroForms.AcroFormExtensions.GetFields(Form)
                ' A radio group holds the value of its (nameless) buttons; other parents only name their children.
                If TypeOf Field Is UglyToad.PdfPig.AcroForms.Fields.AcroNonTerminalField AndAlso Not TypeOf Field Is UglyToad.PdfPig.AcroForms.Fields.AcroRadioButtonsField Then Continue For
                If String.IsNullOrEmpty(Field.Information?.PartialName) Then Continue For
                Dim Item As New PdfField With {.Name = Field.Information?.PartialName}
                Select Case Field.FieldType
                    Case UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.Checkbox, UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.Checkboxes
                        Item.FieldType = PdfFieldType.CheckBox
                    Case UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.RadioButton, UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.RadioButtons
                        Item.FieldType = PdfFieldType.RadioButton
                    Case UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.ComboBox
                        Item.FieldType = PdfFieldType.Dropdown
                    Case UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.ListBox
                        Item.FieldType = PdfFieldType.ListBox
                    Case UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.Signature
                        Item.FieldType = PdfFieldType.Signature
                    Case UglyToad.PdfPig.AcroForms.Fields.AcroFieldType.PushButton
                        Item.FieldType = PdfFieldType.Button
                    Case Else
                        Item.FieldType = PdfFieldType.Text
                End Select
                If TypeOf Field Is UglyToad.PdfPig.AcroForms.Fields.AcroCheckboxField Then
                    Item.Value = DirectCast(Field, UglyToad.PdfPig.AcroForms.Fields.AcroCheckboxField).IsChecked
                Else
                    Item.Value = TokenText(Field, "V")
                End If
                Item.DefaultValue = TokenText(Field, "DV")
                Fields.Add(Item)
            Next
        End Sub

        ''' <summary>The text of the field's entry (a string, or a name such as a radio group's choice); Nothing when it has none.</summary>
        Private Shared Function TokenText(Field As UglyToad.PdfPig.AcroForms.Fields.AcroFieldBase, Key As String) As String
            Dim Token As UglyToad.PdfPig.Tokens.IToken = Nothing
            If Not Field.Dictionary.TryGet(UglyToad.PdfPig.Tokens.NameToken.Create(Key), Token) Then Return Nothing
            Return TryCast(Token, UglyToad.PdfPig.Tokens.IDataToken(Of String))?.Data
        End Function
    End Class

End Namespace
