' Holds the settings of an attachment-processing action and turns them into a marked-up one-line
' description. The constructor gives each instance a key from UniqueKey, and ToString serialises
' the properties to JSON, leaving out the ignored ones.
Imports Newtonsoft.Json
Imports LiteDB
Public Class clsActionAttachments
    Public Property _id As String = ""
    Public Property ClassName As String = "Attachments"
    Public Property ClassDesc As String = "Process Attachments"
    <JsonIgnore><BsonIgnore>
    Public Property ClassGroup As String = "Common"
    Public Property Mask As String = ""
    Public Property SaveTo As String = ""
    Public Property RenameTo As String = ""
    Public Property AssignTo As String = ""
    Public Property Overwrite As Boolean
    Public Property Unique As Boolean
    Public Property IncludeInline As Boolean
    Public Sub New()
        _id = UniqueKey
    End Sub
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            ' The mask always leads, and everything else appears only when SaveTo is non-empty.
            ' For example, Mask "*.pdf", SaveTo "C:\In" and Overwrite True give the mask, "Save
            ' To", the path, "(Overwrite)" and then the AssignTo part.
            Dim AD As String = MarkUp(Me.Mask, Theme.SyntaxColor.Param1)
            If Me.SaveTo.Length > 0 Then
                AD &= MarkUp("Save To") & MarkUp(Me.SaveTo, Theme.SyntaxColor.Param2) & IIf(Me.RenameTo.Length > 0, MarkUp("Rename To") & MarkUp(Me.RenameTo, Theme.SyntaxColor.Param2), "").ToString() & IIf(Me.Overwrite, MarkUp("(Overwrite)", Theme.SyntaxColor.Param3), "").ToString() & IIf(Me.Unique, MarkUp("(Make Unique)", Theme.SyntaxColor.Param3), "").ToString() & MarkUpAssignTo(AssignTo)
            End If
            Return AD

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
