''' <summary>
''' Parses a page-range string into a start page, an end page or a list of page tokens, and answers
''' whether a given page number falls inside it. Setting PageRange reparses everything, HasPage, the
''' default indexer, reads the parsed state, and UsePageNumberInFile reports whether any range was
''' given.
''' </summary>
Public Class clsDocumentPageRange

    Public Property FromPage As Integer
    Public Property ToPage As Integer
    Public Property Pages As List(Of String) = New List(Of String)
    Private strPageRange As String = ""
    Public Sub New(ByVal ForPageRange As String)
        PageRange = ForPageRange
    End Sub

    Public Property PageRange As String
        Get
            Return strPageRange
        End Get
        Set(value As String)
            ' Each assignment resets the bounds and the token list first; value must not be
            ' Nothing because Length is read on it.
            strPageRange = value
            FromPage = 0
            ToPage = 0
            Pages.Clear()
            If strPageRange.Length > 0 Then
                If strPageRange.Contains("-") Then
                    ' In a dash form whose parts yield 3 and 7, FromPage is 3 and ToPage is 7; if
                    ' they yield 7 and 3, ToPage drops to 0, which HasPage treats as open-ended,
                    ' so the range means page 7 onward.
                    Pages = strPageRange.Split("-"c).ToList
                    If Pages IsNot Nothing AndAlso Pages.Count >= 0 Then
                        FromPage = Pages.Item(0).IntFromString
                        If Pages.Count >= 1 Then
                            ToPage = Pages(1).IntFromString
                        End If
                        If (ToPage < FromPage) Then
                            ToPage = 0
                        End If
                    End If
                    ' A start that yields 0 becomes page 1.
                    If FromPage = 0 Then
                        FromPage = 1
                    End If
                Else
                    If strPageRange.Contains(",") Then
                        ' A comma list keeps its tokens in Pages and leaves both bounds at 0,
                        ' which is how HasPage recognises it.
                        Pages = strPageRange.Split(","c).ToList
                        Exit Property
                    Else
                        FromPage = strPageRange.IntFromString
                        ToPage = strPageRange.IntFromString
                    End If
                End If
            End If

        End Set
    End Property

    Default Public ReadOnly Property HasPage(ByVal PageNumber As Integer) As Boolean
        Get
            Try
                ' With both bounds at 0, an empty range matches every page, while a comma list
                ' matches only pages equal to one of its non-blank tokens.
                If FromPage = 0 And ToPage = 0 Then
                    HasPage = True
                    If PageRange.Contains(",") Then
                        HasPage = False
                        If Pages IsNot Nothing Then
                            For Each strPageNumber As String In Pages
                                If strPageNumber.Trim.Length > 0 AndAlso (PageNumber = strPageNumber.IntFromString) Then
                                    HasPage = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    HasPage = False
                    ' Otherwise a page matches from FromPage up to ToPage, or any higher page when
                    ' ToPage is 0; any exception makes the result False.
                    If PageNumber >= FromPage AndAlso (PageNumber <= ToPage Or ToPage = 0) Then
                        Return True
                    End If
                End If
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property UsePageNumberInFile As Boolean
        Get
            If Not String.IsNullOrEmpty(PageRange) Then
                Return True
            Else
                If FromPage > 0 Or ToPage > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

End Class
