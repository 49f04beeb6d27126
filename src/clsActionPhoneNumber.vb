Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionPhoneNumber
    
    ''' <summary>
    ''' LiteDB takes a property named _id as the document key; the constructor fills it, and a
    ''' loaded value replaces it.
    ''' </summary>
    Public Property _id As String
    Public Property ClassName As String = "PhoneNumber"
    Public Property ClassDesc As String = "Normalize Phone Number"
    ''' <summary>
    ''' ClassGroup is never stored, so after loading it always holds this default rather than a
    ''' saved value.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Twilio"
    ''' <summary>
    ''' These strings default to empty rather than Nothing, which ActionDescription relies on when
    ''' it reads Country.Length.
    ''' </summary>
    Public Property PhoneNumber As String = ""
    Public Property Country As String = ""
    Public Property MakeInternational As Boolean
    Public Property AssignTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub

    ''' <summary>
    ''' Built from the other properties on each read, so it is kept out of storage.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            ' IIf evaluates both branches, so both markups are always built, and Country must not
            ' be Nothing. A False MakeInternational reads "(Make Domestic)".
            Return TGlobals.MarkUp(Me.PhoneNumber, TGlobals.Theme.SyntaxColor.Param1, False) & IIf(Me.Country.Length > 0, TGlobals.MarkUp("(" & Me.Country & ")", TGlobals.Theme.SyntaxColor.Param2, False), "").ToString & TGlobals.MarkUp(IIf(Me.MakeInternational, "(Make International)", "(Make Domestic)").ToString, TGlobals.Theme.SyntaxColor.Param3, False) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The JSON leaves out ClassGroup and ActionDescription because of their JsonIgnore
        ' attributes.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
