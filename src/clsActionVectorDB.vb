''' <summary>
''' Holds the settings for an embedded vector database action, where Operation chooses between
''' updating, deleting, searching or dropping a collection. ActionDescription reads Operation to
''' decide which of the other fields appear in the marked-up summary, so search-only settings show
''' only for Search. The object is serialized with either JsonSettings or
''' JsonSettingsCompresssedEncoded, and Clone gives a shallow copy that keeps the same _id.
''' </summary>
Public Class clsActionVectorDB

    Public Property _id As String

    Public Property ClassName As String = "VectorDB"
    Public Property ClassDesc As String = "Embedded Vector Database"
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()>
    Public Property ClassGroup As String = "Data"

    Public Property CollectionName As String = ""
    ''' <summary>
    ''' The description handles Update, Delete and Search explicitly; Drop or any other value falls
    ''' to the default branch.
    ''' </summary>
    Public Property Operation As String = "Update" 'Update,Delete,Drop,Search
    Public Property Key As String = ""
    Public Property Source As String = ""
    Public Property Value As String = ""
    Public Property Dated As String = "%Msg_Date%"
    Public Property GetEmbeddings As Boolean
    Public Property Dimensions As Integer

    Public Property IncludeContent As Boolean = True
    Public Property SearchReturnAs As Integer
    Public Property Top As Integer = 10 'top n to return
    Public Property SearchMaxTokens As Integer = 16384 'max tokens to return
    ''' <summary>
    ''' Stored with the action but not shown in ActionDescription.
    ''' </summary>
    Public Property SearchThreshold As Double = 0.2  'min. similarity score
    Public Property SearchWithinDates As Boolean
    Public Property SearchFromDate As String = ""
    Public Property SearchToDate As String = ""

    Public Property AssignTo As String = ""
    Public Property AssignTopTitleTo As String = ""

    Public Sub New()
        'init id to use
        _id = UniqueKey()
    End Sub

    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()>
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim s As String

            s = MarkUp(Operation, "", False)
            ' Drop names the collection directly ("Drop" then the collection), while every other
            ' operation inserts "In" before it.
            If Operation = "Drop" Then
                s &= MarkUp(CollectionName, Theme.SyntaxColor.Param1, False)
            Else
                s &= MarkUp("In", "", False) & MarkUp(CollectionName, Theme.SyntaxColor.Param1, False)
            End If

            Select Case Operation
                Case "Update"
                    ' Update shows the pair as Key = Value, then the assign target.
                    s &= MarkUp("Key", "", False) & MarkUp(Key, Theme.SyntaxColor.Param2, False) & MarkUp("=", "", False) & MarkUp(Value, Theme.SyntaxColor.Param2, False) &
                    MarkUpAssignTo(AssignTo, "Assign To")
                Case "Delete"
                    s &= MarkUp("Key", "", False) & MarkUp(Key, Theme.SyntaxColor.Param2, False) &
                    MarkUpAssignTo(AssignTo, "Assign To")

                Case "Search"
                    s &= MarkUp("For", "", False)
                    s &= MarkUp(Value, Theme.SyntaxColor.Param2, False)
                    s &= MarkUp("Top", "", False) & MarkUp(Top.ToString, Theme.SyntaxColor.Param3, False)
                    ' A limit of zero hides the clause; the default 16384 is always shown.
                    If SearchMaxTokens > 0 Then
                        s &= MarkUp("Max Tokens", "", False) & MarkUp(SearchMaxTokens.ToString, Theme.SyntaxColor.Param3, False)
                    End If
                    ' The date range is shown whenever the flag is set, even if either date is
                    ' still empty.
                    If SearchWithinDates Then
                        s &= MarkUp("Between", "", False) & MarkUp(SearchFromDate, Theme.SyntaxColor.Param3, False) & MarkUp("And", "", False) & MarkUp(SearchToDate, Theme.SyntaxColor.Param3, False)
                    End If
                    s &= MarkUpAssignTo(AssignTo, "Assign To")

                ' Reached by Drop and by any unrecognised Operation, so only the collection and
                ' the assign target are described.
                Case Else
                    s &= MarkUpAssignTo(AssignTo, "Assign To")
            End Select

            Return s
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
    ''' <summary>
    ''' Same object graph as ToString, but serialized with the JsonSettingsCompresssedEncoded
    ''' settings instead of JsonSettings.
    ''' </summary>
    Public Function ToStringAsciiEncoded() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompresssedEncoded)
    End Function

    ''' <summary>
    ''' MemberwiseClone copies every property value, including _id, so the clone has the same key as
    ''' the original; all fields are strings or value types, so changing one copy's properties does
    ''' not affect the other.
    ''' </summary>
    Public Function Clone() As clsActionVectorDB
        Return DirectCast(Me.MemberwiseClone(), clsActionVectorDB)
    End Function

End Class
