' Generates a random passcode from CharType, CharNumb and IncludeUpper, and stores those settings.
' Create builds the code: for word types it first appends one or two entries from
' TGlobals.LocalSettings.RandomWordsList, then appends CharNumb characters from a pool chosen by
' CharType. Every pick goes through NextRandom, which draws from the cryptographic generator Rnd.
' PassWordType names the chosen type for ActionDescription.
Imports Newtonsoft.Json
Imports LiteDB
Imports System.Security.Cryptography

Public Class clsActionPassCode

    Public Property _id As String
    Public Property ClassName As String = "PassCode"
    Public Property ClassDesc As String = "Create Passcode"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "General"
    ''' <summary>
    ''' Values 0 to 5 select the pool and any words, matching the names in PassWordType.
    ''' </summary>
    Public Property CharType As Integer = 0
    ''' <summary>
    ''' The number of pool characters appended after any words; zero or less makes the For loop run
    ''' no times.
    ''' </summary>
    Public Property CharNumb As Integer = 6
    Public Property IncludeUpper As Boolean = True
    Public Property AssignTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Return TGlobals.MarkUp("Of", "", False) & TGlobals.MarkUpUnQuoted(Me.PassWordType, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("Containing", "", False) & TGlobals.MarkUp(Me.CharNumb.ToString, TGlobals.Theme.SyntaxColor.Param2, False) & TGlobals.MarkUp("Characters", "", False) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
        End Get
    End Property

    Private ReadOnly Rnd As RandomNumberGenerator = RandomNumberGenerator.Create()

    ''' <summary>
    ''' Returns a value from minValue up to but not including maxValue, using rejection sampling so
    ''' every result is equally likely. For a range of 10, total is 4294967296 and total Mod 10 is
    ''' 6, so limit is 4294967290. Draws at or above that are discarded, leaving an even spread over
    ''' 0 to 9 for value Mod 10. Equal bounds return minValue without drawing.
    ''' </summary>
    Private Function NextRandom(minValue As Integer, maxValue As Integer) As Integer
        If maxValue < minValue Then Throw New ArgumentOutOfRangeException(NameOf(maxValue))
        If maxValue = minValue Then Return minValue
        ' CLng keeps the subtraction and the later addition of 1 from overflowing Integer.
        Dim range As Long = CLng(maxValue) - minValue
        Dim total As Long = CLng(UInteger.MaxValue) + 1L
        Dim limit As Long = total - (total Mod range)
        Dim bytes(3) As Byte
        Dim value As Long
        Do
            Rnd.GetBytes(bytes)
            value = BitConverter.ToUInt32(bytes, 0)
        Loop While value >= limit
        Return CInt(minValue + (value Mod range))
    End Function

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property PassWordType() As String
        Get
            Dim result As String
            Select Case CharType

                Case 0
                    result = $"Letters{IIf(IncludeUpper, " (Including Uppercase)", "")}"

                Case 1
                    result = $"Letters & Numbers{IIf(IncludeUpper, " (Including Uppercase)", "")}"

                Case 2
                    result = $"Letters, Numbers & Special Characters{IIf(IncludeUpper, " (Including Uppercase)", "")}"

                Case 3
                    result = "Numbers"

                Case 4
                    result = "Random Word & Numbers"

                Case 5
                    result = "Two Random Words & Numbers"

                Case Else
                    result = ""

            End Select

            Return result
        End Get

    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property Create() As String
        Get
            Try
                Dim sOut As New Text.StringBuilder
                Dim sLetter As String
                Dim strRef As String = ""
                Dim iLen, i, iNumb, iLast As Integer

                Select Case CharType

                    'Random Words
                    Case 4
                        ' The upper bound is exclusive, so the index runs from 0 to Count - 1.
                        iNumb = NextRandom(0, TGlobals.LocalSettings.RandomWordsList.Count)
                        Dim strWord = TGlobals.LocalSettings.RandomWordsList(iNumb)
                        If IncludeUpper Then
                            strWord = strWord.ToTitleCase
                        End If
                        sOut.Append(strWord)

                    'Two Random Words
                    Case 5
                        iNumb = NextRandom(0, TGlobals.LocalSettings.RandomWordsList.Count)
                        Dim strWord = TGlobals.LocalSettings.RandomWordsList(iNumb)
                        If IncludeUpper Then
                            strWord = strWord.ToTitleCase
                        End If
                        sOut.Append(strWord)

                        iNumb = NextRandom(0, TGlobals.LocalSettings.RandomWordsList.Count)
                        strWord = TGlobals.LocalSettings.RandomWordsList(iNumb)
                        If IncludeUpper Then
                            strWord = strWord.ToTitleCase
                        End If
                        sOut.Append(strWord)

                End Select

                ' Types 3, 4 and 5 share the digit pool, so CharType 5 with CharNumb 4 gives two
                ' words followed by four digits.
                Select Case CharType

                    Case 0
                        strRef = "abcdefghijklmnopqrstuvwxyz" & IIf(IncludeUpper, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", "").ToString

                    Case 1
                        strRef = "abcdefghijklmnopqrstuvwxyz" & IIf(IncludeUpper, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", "").ToString & "0123456789"

                    Case 2
                        strRef = "abcdefghijklmnopqrstuvwxyz" & IIf(IncludeUpper, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", "").ToString & "0123456789~!@#$%^&*_-+=|\(){}[]:;<>?/"

                    Case 3, 4, 5
                        strRef = "0123456789"

                End Select

                ' A CharType outside 0 to 5 leaves strRef empty, so with CharNumb above 0
                ' no re-pick is made, Substring throws and the result is an empty string.
                iLen = strRef.Length - 1
                For i = 1 To CharNumb
                    ' Passing iLen + 1 as the exclusive bound makes every index from 0 to iLen
                    ' possible.
                    iNumb = NextRandom(0, iLen + 1)

                    ' Re-picking until the index differs from the last one means no character
                    ' repeats immediately whenever the pool holds more than one character.
                    If iNumb = iLast AndAlso iLen > 0 Then
                        ' Re-pick the number
                        Do Until iNumb <> iLast
                            iNumb = NextRandom(0, iLen + 1)
                        Loop
                    End If
                    iLast = iNumb

                    sLetter = strRef.Substring(iNumb, 1)

                    sOut.Append(sLetter)

                Next

                Return sOut.ToString

            Catch ex As Exception
                ' Any exception ends generation and returns an empty string instead of a partial
                ' code.
                Return ""
            End Try
        End Get

    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
