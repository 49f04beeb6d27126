' Stand-in for Chilkat's JsonArray (Chilkat .NET is not served here): a JSON array on Newtonsoft.Json's
' JArray, sharing parsing, emitting and type codes with JsonObject. Index -1 in the Add methods appends.
Imports Newtonsoft.Json.Linq

Namespace Chilkat

    Public Class JsonArray
        Friend Arr As JArray

        Public Sub New()
            Arr = New JArray
        End Sub

        Friend Sub New(Wrapped As JArray)
            Arr = Wrapped
        End Sub

        Public Property EmitCompact As Boolean = True
        Public Property EmitCrLf As Boolean = True
        Public Property LastMethodSuccess As Boolean

        Public Function Load(Json As String) As Boolean
            Dim t As JToken = JsonShared.Parse(Json)
            LastMethodSuccess = TypeOf t Is JArray
            If LastMethodSuccess Then Arr = DirectCast(t, JArray)
            Return LastMethodSuccess
        End Function

        Public Function Emit() As String
            Return JsonShared.Emit(Arr, EmitCompact, EmitCrLf)
        End Function

        Public ReadOnly Property Size As Integer
            Get
                Return Arr.Count
            End Get
        End Property

        Private Function ItemAt(Index As Integer) As JToken
            If Index < 0 OrElse Index >= Arr.Count Then Return Nothing
            Return Arr(Index)
        End Function

        Public Function TypeAt(Index As Integer) As Integer
            Return JsonShared.TypeCode(ItemAt(Index))
        End Function

        Public Function StringAt(Index As Integer) As String
            Dim s As String = JsonShared.ScalarText(ItemAt(Index))
            LastMethodSuccess = s IsNot Nothing
            Return s
        End Function

        Public Function ObjectAt(Index As Integer) As JsonObject
            Dim o As JObject = TryCast(ItemAt(Index), JObject)
            LastMethodSuccess = o IsNot Nothing
            Return If(o Is Nothing, Nothing, New JsonObject(o))
        End Function

        Public Function ArrayAt(Index As Integer) As JsonArray
            Dim a As JArray = TryCast(ItemAt(Index), JArray)
            LastMethodSuccess = a IsNot Nothing
            Return If(a Is Nothing, Nothing, New JsonArray(a))
        End Function

        Private Function Insert(Index As Integer, Value As JToken) As Boolean
            If Index < 0 OrElse Index >= Arr.Count Then
                Arr.Add(Value)
            Else
                Arr.Insert(Index, Value)
            End If
            LastMethodSuccess = True
            Return True
        End Function

        Public Function AddStringAt(Index As Integer, Value As String) As Boolean
            Return Insert(Index, New JValue(Value))
        End Function

        Public Function AddNumberAt(Index As Integer, NumericStr As String) As Boolean
            Dim v As JValue = JsonShared.Number(NumericStr)
            LastMethodSuccess = v IsNot Nothing AndAlso Insert(Index, v)
            Return LastMethodSuccess
        End Function

        Public Function AddObjectAt(Index As Integer) As Boolean
            Return Insert(Index, New JObject)
        End Function

        Public Function AddObjectCopyAt(Index As Integer, JsonObj As JsonObject) As Boolean
            LastMethodSuccess = JsonObj IsNot Nothing AndAlso Insert(Index, JsonObj.Obj.DeepClone)
            Return LastMethodSuccess
        End Function

        ''' <summary>Appends copies of the items of another array.</summary>
        Public Function AppendArrayItems(JArr As JsonArray) As Boolean
            LastMethodSuccess = JArr IsNot Nothing
            If LastMethodSuccess Then
                For Each t As JToken In JArr.Arr.ToList
                    Arr.Add(t.DeepClone)
                Next
            End If
            Return LastMethodSuccess
        End Function
    End Class

End Namespace
