''' <summary>
''' Carries an extracted string, defaulting to empty, together with an integer position, a padding
''' amount and a flag.
''' </summary>
Public Class clsFieldParsingExtractedData
    Public Property Data As String = ""
    Public Property OutOfBlock As Boolean
    Public Property Pointer As Integer
    Public Property JsonPadding As Integer

End Class
