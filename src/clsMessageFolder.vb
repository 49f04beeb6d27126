' Record for one message folder, stored with LiteDB and serialised with Newtonsoft JSON. Its
' computed properties are excluded from both. Each new instance gets a fresh unique _id, and
' sorting orders folders by their parent id followed by their own id.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsMessageFolder
    Implements IComparable(Of clsMessageFolder)

    Public Property _id As String = ""
    Public Property ParentId As String = ""
    Public Property SourceId As String = ""
    Public Property FolderName As String = ""
    Public Property SolutionId As String = ""
    Public Property AutomationId As String = ""
    Public Property Flags As Integer

    <BsonIgnore>
    <JsonIgnore>
    Public Property MessageCount As Long

    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property ParentAndId As String
        Get
            ' Joined with no separator, so ParentId "A" with _id "BC" gives the same key as "AB"
            ' with "C".
            Return $"{ParentId}{_id}"
        End Get
    End Property

    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property Valid As Boolean
        Get
            ' ParentId and SourceId may be empty and the folder still counts as valid.
            If String.IsNullOrEmpty(_id) Or String.IsNullOrEmpty(SolutionId) Or String.IsNullOrEmpty(AutomationId) Or String.IsNullOrEmpty(FolderName) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function

    Public Function CompareTo(other As clsMessageFolder) As Integer Implements IComparable(Of clsMessageFolder).CompareTo
        ' A null argument compares as equal rather than sorting first or last.
        If other Is Nothing Then
            Return 0
        End If
        Return Me.ParentAndId.CompareTo(other.ParentAndId)
    End Function

End Class
