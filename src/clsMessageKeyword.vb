''' <summary>
''' Pairs a Token string with an integer Count; both are plain public fields that start unset.
''' </summary>
Public Class clsMessageKeyword
    Public Token As String
    Public Count As Integer
End Class
