' Describes a CSV-to-HTML conversion action as a plain settings object that LiteDB stores and
' Newtonsoft.Json serialises. The constructor gives each instance a key, ActionDescription renders
' a marked-up summary of the CSV input and its assignment target, and ToString returns the JSON
' form.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionCSVToHtml


    Public Property _id As String


    Public Property ClassName As String = "CSVToHtml"
    Public Property ClassDesc As String = "Convert CSV To Html"
    ''' <summary>
    ''' Excluded from both JSON and LiteDB, so this group label is never persisted and comes only
    ''' from the initializer.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "CSV"

    Public Property CSV As String = ""
    Public Property FullHtml As Boolean = True
    Public Property UseDefaultCSS As Boolean = True
    Public Property UseBootStrap As Boolean
    Public Property BootStrapColor As String = "Default"
    Public Property BootStrapBordered As Boolean = True
    Public Property BootStrapStriped As Boolean
    Public Property BootStrapSmall As Boolean
    Public Property BootStrapResponsive As Boolean = True
    Public Property BootStrapHover As Boolean
    Public Property CSS As String = ""

    Public Property Title As String = ""

    Public Property AssignTo As String = ""

    Public Sub New()

        ' Every new action gets its own key from TGlobals.UniqueKey.
        _id = TGlobals.UniqueKey

    End Sub

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescription As String

            strDescription = TGlobals.MarkUp(CSV, TGlobals.Theme.SyntaxColor.Param1)

            strDescription &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

            Return strDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
