''' <summary>
''' Holds the settings for an Azure file-link action: account, access key, share, files, a validity
''' period in minutes, an optional IP range and a target to assign the result to. The constructor
''' gives each new instance its own key. ActionDescription turns these settings into a marked-up
''' summary for display. ToString serializes the object to JSON using the shared JsonSettings.
''' </summary>
Public Class clsActionAzureFileLink

    Public Property _id As String

    Public Property ClassName As String = "AzureFileLink"
    Public Property ClassDesc As String = "Azure File Get Link"
    ''' <summary>
    ''' Fixed for this type; the attributes keep it out of both the JSON output and the LiteDB
    ''' document.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()>
    Public Property ClassGroup As String = "Azure"

    Public Property AccessKey As String = ""
    Public Property [Account] As String = ""
    Public Property Share As String = ""
    Public Property Files As String = ""

    Public Property ValidForMins As Integer = 1440
    Public Property IPAddressRange As String = ""

    Public Property AssignTo As String = ""

    Public Sub New()
        'init id to use
        _id = UniqueKey()
    End Sub

    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()>
    Public ReadOnly Property ActionDescription() As String
        Get
            ' Errors inside the getter do not propagate to the caller, so a summary is still
            ' returned rather than an exception.
            On Error Resume Next
            Dim s As String = MarkUp("Account", "", False) & MarkUp([Account], Theme.SyntaxColor.Param1, False)
            s &= MarkUp("Share", "", False) & MarkUp(Share, Theme.SyntaxColor.Param2, False)
            s &= MarkUp("For", "", False) & MarkUp(Files, Theme.SyntaxColor.Param2, False)
            ' A value of zero or less leaves out the validity clause; the default 1440 shows as
            ' "1440 Mins".
            If ValidForMins > 0 Then
                s &= MarkUp("Valid For", "", False)
                s &= MarkUp($"{ValidForMins} Mins", Theme.SyntaxColor.Param3, False)
            End If
            ' The IP clause appears only when a range has been entered.
            If IPAddressRange.Length > 0 Then
                s &= MarkUp("IP Address", "", False) & MarkUp(IPAddressRange, Theme.SyntaxColor.Param3, False)
            End If

            s &= MarkUpAssignTo(AssignTo, "Assign To")
            Return s
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
