' Holds the changes to apply to an incoming message, where each integer option uses 0 to mean
' leave unchanged. ActionDescription builds a summary that appends only the options that are set,
' always in the same order: categories, importance, focus, read state, follow-up flag, then
' subject. No options set gives an empty string.
Imports System.Collections.Concurrent
Imports System.Net.Http
Public Class clsActionOffice365UpdateMessage
    Public Property _id As String = TGlobals.UniqueKey
    Public Property ClassName As String = "Office365UpdateMessage"
    Public Property ClassDesc As String = "Update Incoming Message"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Office365"
    Public Property Categories As String = ""
    Public Property Focused As Integer ' 0 = Do Nothing, 1 = Set Focused, 2 = Set Other
    Public Property Importance As Integer '0 = Do Nothing, 1 = Low, 2 =  Normal, 3 = High
    Public Property IsRead As Integer '0 = Do Nothing, 1 = Mark As Read, 2 = Mark As Unread
    Public Property FollowUpFlag As Integer '0 = Do Nothing, 1 = None, 2 = Complete, 3 = Follow Up 
    Public Property Subject As String = ""
    Public Property DueDays As String = ""
    Public Sub New()
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' For example, Categories "Red" with Importance 3 and IsRead 2 gives "Categories Red
            ' (Importance High)(Mark As Not Read)", each part marked up.
            Dim retval As String = ""
            If Categories.Length > 0 Then
                retval = TGlobals.MarkUp("Categories") &
                        TGlobals.MarkUp(Me.Categories, TGlobals.Theme.SyntaxColor.Param1)
            End If
            If Importance > 0 Then
                ' Values above 3 pass the outer test but match no case, so they add nothing.
                Select Case Importance
                    Case 1
                        retval &= TGlobals.MarkUp(code:="(Importance Low)", Theme:=TGlobals.Theme.SyntaxColor.Param2)
                    Case 2
                        retval &= TGlobals.MarkUp(code:="(Importance Normal)", Theme:=TGlobals.Theme.SyntaxColor.Param2)
                    Case 3
                        retval &= TGlobals.MarkUp(code:="(Importance High)", Theme:=TGlobals.Theme.SyntaxColor.Param2)
                End Select
            End If
            If Focused > 0 Then
                ' Any positive value other than 1, not just 2, shows as "Not Focused"; IsRead
                ' below works the same way.
                retval &= TGlobals.MarkUp(String.Format("({0})", IIf(Me.Focused = 1, "Focused", "Not Focused")), Theme:=TGlobals.Theme.SyntaxColor.Param2)
            End If

            If IsRead > 0 Then
                retval &= TGlobals.MarkUp(String.Format("({0})", IIf(Me.IsRead = 1, "Mark As Read", "Mark As Not Read")), Theme:=TGlobals.Theme.SyntaxColor.Param2)
            End If
            If FollowUpFlag > 0 Then
                Select Case FollowUpFlag
                    Case 1
                        retval &= TGlobals.MarkUp(code:="(Not Flagged)", Theme:=TGlobals.Theme.SyntaxColor.Param2)
                    Case 2
                        retval &= TGlobals.MarkUp(code:="(Complete)", Theme:=TGlobals.Theme.SyntaxColor.Param2)
                    Case 3
                        ' DueDays is shown only with the follow-up flag, as given.
                        retval &= TGlobals.MarkUp(code:=String.Format("(Follow Up {0})", DueDays), Theme:=TGlobals.Theme.SyntaxColor.Param2)
                End Select
            End If
            If Not String.IsNullOrEmpty(Subject) Then
                retval &= TGlobals.MarkUp("Subject =") &
                    TGlobals.MarkUp(Me.Subject, TGlobals.Theme.SyntaxColor.Param3)
            End If
            Return retval
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
