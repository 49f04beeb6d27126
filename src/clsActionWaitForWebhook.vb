''' <summary>
''' Holds the settings for a wait-for-webhook action and builds a marked-up one-line summary of them
''' for display. ToString serializes the instance as JSON, and the properties marked JsonIgnore and
''' BsonIgnore are left out of both JSON and LiteDB storage.
''' </summary>
Public Class clsActionWaitForWebhook

    Public Property _id As String = TGlobals.UniqueKey
    Public Property ClassName As String = "WaitForWebhook"
    Public Property ClassDesc As String = "Wait For Webhook"
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public Property ClassGroup As String = "Web"
    Public Property Name As String = ""
    Public Property ExpireAfterMins As Integer = 60
    Public Property ResponseContentType As String = "text/html"
    Public Property Response As String = ""
    ''' <summary>
    ''' This has no initializer, so it is Nothing until it is assigned.
    ''' </summary>
    Public Property RequestParameters As List(Of clsKeyValuePair)
    Public Property FieldAssignments As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            'return layout description

            Dim sDetails As String = ""


            sDetails = TGlobals.MarkUp(Name, TGlobals.Theme.SyntaxColor.Param1) & _
                       TGlobals.MarkUp("Wait For") & _
                       TGlobals.MarkUp($"{ExpireAfterMins} Minutes", TGlobals.Theme.SyntaxColor.Param2)

            ' The "Respond With" part is added only when a response text is set.
            If Me.Response.Length > 0 Then
                sDetails += TGlobals.MarkUp("Respond With") & _
                            TGlobals.MarkUp(Response, TGlobals.Theme.SyntaxColor.Param3)
            End If

            If Me.FieldAssignments.Length > 0 Then
                Dim FieldAssignmentList As New List(Of String)
                ' Entries are separated by character 27, and each entry holds a value and a
                ' variable name separated by a tab.
                FieldAssignmentList = Me.FieldAssignments.Split(Chr(27)).ToList

                Dim sFieldAssignmentList As New System.Text.StringBuilder
                For Each FieldAssignment As String In FieldAssignmentList
                    'assume the first tabbed field is the variable
                    If FieldAssignment.Length > 0 Then
                        Dim TabMarker As Integer = FieldAssignment.IndexOf(vbTab)
                        ' A TabMarker of 0 or -1 skips the entry, so entries with no tab or with
                        ' an empty part before the tab are left out.
                        If TabMarker > 0 Then
                            If sFieldAssignmentList.Length > 0 Then sFieldAssignmentList.Append(",")
                            ' The two parts are swapped for display, so "Amount<tab>Total" becomes
                            ' "Total=Amount".
                            sFieldAssignmentList.Append($"{FieldAssignment.Substring(TabMarker + 1)}={FieldAssignment.Substring(0, TabMarker)}")
                        End If
                    End If
                Next
                sDetails += TGlobals.MarkUp(sFieldAssignmentList.ToString, TGlobals.Theme.SyntaxColor.AssignToColor)

            End If

            Return sDetails

        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The serialized JSON leaves out ClassGroup and ActionDescription.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
