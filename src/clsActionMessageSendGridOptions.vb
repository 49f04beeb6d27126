''' <summary>
''' Holds options for sending a message through SendGrid: sandbox mode, click and open tracking, and
''' footer text or HTML.
''' </summary>
Public Class clsActionMessageSendGridOptions
#Region "Properties"
    Public Property Sandbox As Boolean
    Public Property ClickTracking As Boolean
    Public Property OpenTracking As Boolean
    Public Property Footer As Boolean
    Public Property FooterText As String
    Public Property FooterHtml As String
#End Region
End Class
