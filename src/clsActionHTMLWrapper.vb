' Holds the settings of a "wrap HTML" action and turns them into a complete page. The HTML
' property copies the settings into a clsBootStrapTemplateFields, has a clsBootStrapTemplate build
' the wrap page, and can then inline its CSS. ToString serializes the object to JSON, and the
' JsonIgnore and BsonIgnore attributes keep ClassGroup, ActionDescription and HTML out of JSON and
' LiteDB storage.
Imports Newtonsoft.Json
Imports LiteDB
Imports System.ComponentModel

Public Class clsActionHTMLWrapper
    Public Property _id As String
    Public Property ClassName As String = "HTMLWrapper"
    Public Property ClassDesc As String = "Wrap HTML"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Web"
    Public Property TextToWrap As String = ""
    Public Property Title As String = ""
    Public Property MetaTagsTable As String = ""
    Public Property StyleSheetLink As String = ""
    Public Property UseDefaultStyles As Boolean = True
    Public Property ConvertToInlineStyles As Boolean
    Public Property UseBootStrap As Boolean
    Public Property UseContainer As Boolean
    Public Property Header As String = ""
    Public Property Footer As String = ""
    Public Property HeaderImage As String = ""
    Public Property Skin As String = "Default"
    Public Property Background As String = ""
    Public Property Foreground As String = ""
    Public Property AssignTo As String = ""
    Sub New()
        ' Each new instance gets its own key from UniqueKey.
        _id = UniqueKey()
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Return MarkUp(TextToWrap, Theme.SyntaxColor.Param1, False) & MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property HTML As String
        Get
            Dim result As String
            Try
                ' The template's "No" flags are the inverse of this class's flags, so
                ' UseDefaultStyles = True gives WrapNoStyles = False. An empty survey field list
                ' is passed, and IsWrapper is set.
                Dim oOptions As New clsBootStrapTemplateFields With {.Skin = Skin, .StyleSheetLink = StyleSheetLink, .SurveyFields = New List(Of clsActionValidationSurveyField), .Title = Title, .UseContainer = UseContainer, .Header = Header,
                                                                     .Footer = Footer, .HeaderImage = HeaderImage, .Foreground = Foreground, .Background = Background, .IsWrapper = True, .Enabled = True, .WrapContent = TextToWrap, .MetaTags = MetaTagsTable,
                                                                     .WrapNoBootStrap = Not UseBootStrap, .WrapNoStyles = Not UseDefaultStyles}
                Dim oTemplate As New clsBootStrapTemplate(oOptions)
                Dim sWrapHTML As String = oTemplate.CreateWrapPage
                ' Inlining runs only when ConvertToInlineStyles is set and Bootstrap is off. If
                ' UseBootStrap is True, the page is returned as built even when the flag is set.
                If ConvertToInlineStyles And UseBootStrap = False Then
                    Dim w As New clsHTMLCSSInline
                    ' The converter's default member is applied to the page, and its output
                    ' replaces the page.
                    sWrapHTML = w(sWrapHTML)
                End If
                result = sWrapHTML
            Catch ex As Exception
                SystemError("clsMessageSourceTypeWebForm.FormHTML")
                ' A failure is reported through SystemError and gives an empty string, so callers
                ' get "" rather than an exception.
                result = ""
            End Try
            Return result
        End Get
    End Property
    Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
