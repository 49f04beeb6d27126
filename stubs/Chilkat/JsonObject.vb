' Stand-in for Chilkat's JsonObject (Chilkat .NET is not served here): a JSON object on Newtonsoft.Json's
' JObject. Objects and arrays handed out (ObjectOf, ArrayAt...) are references into the same document, as
' in Chilkat. Paths are dotted member names with [n] indexes, e.g. "analyzeResult.readResults[0].lines";
' a name holding dots is written in double quotes. Type codes: 1 string, 2 number, 3 object, 4 array,
' 5 boolean, 6 null (-1 when nothing is at the path). String results are Nothing on failure.
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Chilkat

    Public Class JsonObject
        Friend Obj As JObject

        Public Sub New()
            Obj = New JObject
        End Sub

        Friend Sub New(Wrapped As JObject)
            Obj = Wrapped
        End Sub

        Public Property EmitCompact As Boolean = True
        Public Property EmitCrLf As Boolean = True
        Public Property LastMethodSuccess As Boolean

        Public Function Load(Json As String) As Boolean
            Dim t As JToken = JsonShared.Parse(Json)
            LastMethodSuccess = TypeOf t Is JObject
            If LastMethodSuccess Then Obj = DirectCast(t, JObject)
            Return LastMethodSuccess
        End Function

        Public Function Emit() As String
            Return JsonShared.Emit(Obj, EmitCompact, EmitCrLf)
        End Function

        Public ReadOnly Property Size As Integer
            Get
                Return Obj.Count
            End Get
        End Property

        ' ---- members by index ----

        Private Function PropAt(Index As Integer) As JProperty
            If Index < 0 OrElse Index >= Obj.Count Then Return Nothing
            Return Obj.Properties.ElementAt(Index)
        End Function

        Public Function NameAt(Index As Integer) As String
            Dim p As JProperty = PropAt(Index)
            LastMethodSuccess = p IsNot Nothing
            Return If(p Is Nothing, Nothing, p.Name)
        End Function

        Public Function TypeAt(Index As Integer) As Integer
            Dim p As JProperty = PropAt(Index)
            Return JsonShared.TypeCode(If(p Is Nothing, Nothing, p.Value))
        End Function

        Public Function StringAt(Index As Integer) As String
            Dim p As JProperty = PropAt(Index)
            Dim s As String = JsonShared.ScalarText(If(p Is Nothing, Nothing, p.Value))
            LastMethodSuccess = s IsNot Nothing
            Return s
        End Function

        Public Function ObjectAt(Index As Integer) As JsonObject
            Dim p As JProperty = PropAt(Index)
            Dim o As JObject = If(p Is Nothing, Nothing, TryCast(p.Value, JObject))
            LastMethodSuccess = o IsNot Nothing
            Return If(o Is Nothing, Nothing, New JsonObject(o))
        End Function

        Public Function ArrayAt(Index As Integer) As JsonArray
            Dim p As JProperty = PropAt(Index)
            Dim a As JArray = If(p Is Nothing, Nothing, TryCast(p.Value, JArray))
            LastMethodSuccess = a IsNot Nothing
            Return If(a Is Nothing, Nothing, New JsonArray(a))
        End Function

        ' ---- values by path ----

        Public Function HasMember(JsonPath As String) As Boolean
            Return JsonShared.Find(Obj, JsonPath) IsNot Nothing
        End Function

        Public Function JsonTypeOf(JsonPath As String) As Integer
            Return JsonShared.TypeCode(JsonShared.Find(Obj, JsonPath))
        End Function

        Public Function StringOf(JsonPath As String) As String
            Dim s As String = JsonShared.ScalarText(JsonShared.Find(Obj, JsonPath))
            LastMethodSuccess = s IsNot Nothing
            Return s
        End Function

        Public Function IntOf(JsonPath As String) As Integer
            Dim s As String = StringOf(JsonPath)
            Return JsonShared.ToInt(s)
        End Function

        Public Function BoolOf(JsonPath As String) As Boolean
            Dim s As String = StringOf(JsonPath)
            Return s IsNot Nothing AndAlso s.Trim.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function ObjectOf(JsonPath As String) As JsonObject
            Dim o As JObject = TryCast(JsonShared.Find(Obj, JsonPath), JObject)
            LastMethodSuccess = o IsNot Nothing
            Return If(o Is Nothing, Nothing, New JsonObject(o))
        End Function

        Public Function ArrayOf(JsonPath As String) As JsonArray
            Dim a As JArray = TryCast(JsonShared.Find(Obj, JsonPath), JArray)
            LastMethodSuccess = a IsNot Nothing
            Return If(a Is Nothing, Nothing, New JsonArray(a))
        End Function

        ''' <summary>Replaces the value of an existing member; fails when nothing is at the path.</summary>
        Public Function SetStringOf(JsonPath As String, Value As String) As Boolean
            Dim t As JToken = JsonShared.Find(Obj, JsonPath)
            LastMethodSuccess = t IsNot Nothing
            If LastMethodSuccess Then t.Replace(New JValue(Value))
            Return LastMethodSuccess
        End Function

        ''' <summary>The Update methods set the value at the path, creating the members and array items it names.</summary>
        Public Function UpdateString(JsonPath As String, Value As String) As Boolean
            LastMethodSuccess = JsonShared.Update(Obj, JsonPath, New JValue(Value))
            Return LastMethodSuccess
        End Function

        Public Function UpdateNumber(JsonPath As String, NumericStr As String) As Boolean
            Dim v As JValue = JsonShared.Number(NumericStr)
            LastMethodSuccess = v IsNot Nothing AndAlso JsonShared.Update(Obj, JsonPath, v)
            Return LastMethodSuccess
        End Function

        Public Function UpdateBool(JsonPath As String, Value As Boolean) As Boolean
            LastMethodSuccess = JsonShared.Update(Obj, JsonPath, New JValue(Value))
            Return LastMethodSuccess
        End Function

        ''' <summary>Removes the member with this name (a name, not a path).</summary>
        Public Function Delete(Name As String) As Boolean
            LastMethodSuccess = Obj.Remove(Name)
            Return LastMethodSuccess
        End Function

        ' ---- adding members; Index -1 appends ----

        Private Function Insert(Index As Integer, Name As String, Value As JToken) As Boolean
            If Name Is Nothing Then Return False
            Obj.Remove(Name)
            Dim prop As New JProperty(Name, Value)
            If Index < 0 OrElse Index >= Obj.Count Then
                Obj.Add(prop)
            Else
                Obj.Properties.ElementAt(Index).AddBeforeSelf(prop)
            End If
            LastMethodSuccess = True
            Return True
        End Function

        Public Function AddStringAt(Index As Integer, Name As String, Value As String) As Boolean
            Return Insert(Index, Name, New JValue(Value))
        End Function

        Public Function AddIntAt(Index As Integer, Name As String, Value As Integer) As Boolean
            Return Insert(Index, Name, New JValue(Value))
        End Function

        Public Function AddBoolAt(Index As Integer, Name As String, Value As Boolean) As Boolean
            Return Insert(Index, Name, New JValue(Value))
        End Function

        Public Function AddNumberAt(Index As Integer, Name As String, NumericStr As String) As Boolean
            Dim v As JValue = JsonShared.Number(NumericStr)
            LastMethodSuccess = v IsNot Nothing AndAlso Insert(Index, Name, v)
            Return LastMethodSuccess
        End Function

        Public Function AddArrayAt(Index As Integer, Name As String) As Boolean
            Return Insert(Index, Name, New JArray)
        End Function

        Public Function AddObjectCopyAt(Index As Integer, Name As String, JsonObj As JsonObject) As Boolean
            LastMethodSuccess = JsonObj IsNot Nothing AndAlso Insert(Index, Name, JsonObj.Obj.DeepClone)
            Return LastMethodSuccess
        End Function

        Public Function AddArrayCopyAt(Index As Integer, Name As String, JArr As JsonArray) As Boolean
            LastMethodSuccess = JArr IsNot Nothing AndAlso Insert(Index, Name, JArr.Arr.DeepClone)
            Return LastMethodSuccess
        End Function

        Public Function AppendObject(Name As String) As JsonObject
            Dim o As New JObject
            If Not Insert(-1, Name, o) Then Return Nothing
            Return New JsonObject(o)
        End Function

        Public Function AppendObjectCopy(Name As String, JsonObj As JsonObject) As Boolean
            Return AddObjectCopyAt(-1, Name, JsonObj)
        End Function

        Public Function AppendString(Name As String, Value As String) As Boolean
            Return Insert(-1, Name, New JValue(Value))
        End Function
    End Class

    ''' <summary>What JsonObject and JsonArray share: parsing, emitting, paths, type codes.</summary>
    Friend Module JsonShared

        ''' <summary>Parses JSON text keeping numbers and date-like strings as written; Nothing when it is not JSON.</summary>
        Friend Function Parse(Json As String) As JToken
            If String.IsNullOrWhiteSpace(Json) Then Return Nothing
            Try
                Using reader As New JsonTextReader(New StringReader(Json))
                    reader.DateParseHandling = DateParseHandling.None
                    reader.FloatParseHandling = FloatParseHandling.Decimal
                    Dim t As JToken = JToken.ReadFrom(reader)
                    ' Text after the value makes the whole input invalid.
                    If reader.Read() Then Return Nothing
                    Return t
                End Using
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function

        ''' <summary>Compact on one line, or indented by two spaces with CRLF or LF line ends.</summary>
        Friend Function Emit(Token As JToken, Compact As Boolean, CrLf As Boolean) As String
            If Compact Then Return Token.ToString(Formatting.None)
            Dim s As String = Token.ToString(Formatting.Indented).Replace(vbCrLf, vbLf)
            Return If(CrLf, s.Replace(vbLf, vbCrLf), s)
        End Function

        Friend Function TypeCode(Token As JToken) As Integer
            If Token Is Nothing Then Return -1
            Select Case Token.Type
                Case JTokenType.Object : Return 3
                Case JTokenType.Array : Return 4
                Case JTokenType.Integer, JTokenType.Float : Return 2
                Case JTokenType.Boolean : Return 5
                Case JTokenType.Null, JTokenType.Undefined : Return 6
                Case Else : Return 1
            End Select
        End Function

        ''' <summary>A scalar as text: strings as they are, numbers as written, true/false, null as "null".
        ''' Objects, arrays and missing values give Nothing.</summary>
        Friend Function ScalarText(Token As JToken) As String
            If Token Is Nothing Then Return Nothing
            Select Case Token.Type
                Case JTokenType.Object, JTokenType.Array : Return Nothing
                Case JTokenType.Null, JTokenType.Undefined : Return "null"
                Case JTokenType.Boolean : Return If(Token.Value(Of Boolean), "true", "false")
                Case JTokenType.String : Return Token.Value(Of String)
                Case Else : Return Token.ToString(Formatting.None).Trim(""""c)
            End Select
        End Function

        Friend Function ToInt(Text As String) As Integer
            If Text Is Nothing Then Return 0
            Dim d As Decimal
            If Decimal.TryParse(Text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, d) AndAlso
                d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then Return CInt(Decimal.Truncate(d))
            Return 0
        End Function

        ''' <summary>A JSON number from its text, kept as written (1.50 stays 1.50, group separators dropped: 1,234.50 is 1234.50); Nothing when the text is no number.</summary>
        Friend Function Number(Text As String) As JValue
            If String.IsNullOrWhiteSpace(Text) Then Return Nothing
            Text = Text.Trim
            Dim l As Long
            If Long.TryParse(Text, NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, l) Then Return New JValue(l)
            Dim d As Decimal
            If Decimal.TryParse(Text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d) Then Return New JValue(d)
            Dim dbl As Double
            If Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, dbl) AndAlso
                Not Double.IsInfinity(dbl) Then Return New JValue(dbl)
            Return Nothing
        End Function

        ''' <summary>One step of a path: a member name, or an array index when Name is Nothing.</summary>
        Private Structure PathStep
            Public Name As String
            Public Index As Integer
        End Structure

        Private Function Steps(Path As String) As List(Of PathStep)
            Dim result As New List(Of PathStep)
            If Path Is Nothing Then Return Nothing
            Dim i As Integer = 0
            Dim n As Integer = Path.Length
            Dim expectName As Boolean = True
            Do While i < n
                Dim c As Char = Path(i)
                If c = "."c Then
                    i += 1
                    expectName = True
                ElseIf c = "["c Then
                    Dim close As Integer = Path.IndexOf("]"c, i)
                    If close = -1 Then Return Nothing
                    Dim idx As Integer
                    If Not Integer.TryParse(Path.Substring(i + 1, close - i - 1).Trim, idx) OrElse idx < 0 Then Return Nothing
                    result.Add(New PathStep With {.Name = Nothing, .Index = idx})
                    i = close + 1
                    expectName = False
                ElseIf expectName Then
                    Dim name As String
                    If c = """"c Then
                        Dim close As Integer = Path.IndexOf(""""c, i + 1)
                        If close = -1 Then Return Nothing
                        name = Path.Substring(i + 1, close - i - 1)
                        i = close + 1
                    Else
                        Dim j As Integer = i
                        Do While j < n AndAlso Path(j) <> "."c AndAlso Path(j) <> "["c
                            j += 1
                        Loop
                        name = Path.Substring(i, j - i)
                        i = j
                    End If
                    result.Add(New PathStep With {.Name = name})
                    expectName = False
                Else
                    Return Nothing
                End If
            Loop
            Return result
        End Function

        ''' <summary>The value at the path, or Nothing.</summary>
        Friend Function Find(Root As JToken, Path As String) As JToken
            Dim list As List(Of PathStep) = Steps(Path)
            If list Is Nothing OrElse list.Count = 0 Then Return Nothing
            Dim cur As JToken = Root
            For Each s As PathStep In list
                If s.Name IsNot Nothing Then
                    Dim o As JObject = TryCast(cur, JObject)
                    If o Is Nothing Then Return Nothing
                    Dim p As JProperty = o.Property(s.Name)
                    If p Is Nothing Then Return Nothing
                    cur = p.Value
                Else
                    Dim a As JArray = TryCast(cur, JArray)
                    If a Is Nothing OrElse s.Index >= a.Count Then Return Nothing
                    cur = a(s.Index)
                End If
            Next
            Return cur
        End Function

        ''' <summary>Sets the value at the path. Missing members become objects or arrays as the next step needs;
        ''' an index past the end of an array appends.</summary>
        Friend Function Update(Root As JToken, Path As String, Value As JToken) As Boolean
            Dim list As List(Of PathStep) = Steps(Path)
            If list Is Nothing OrElse list.Count = 0 Then Return False
            Dim cur As JToken = Root
            For i As Integer = 0 To list.Count - 1
                Dim s As PathStep = list(i)
                Dim last As Boolean = (i = list.Count - 1)
                Dim child As JToken
                If last Then
                    child = Value
                ElseIf list(i + 1).Name Is Nothing Then
                    child = New JArray
                Else
                    child = New JObject
                End If
                If s.Name IsNot Nothing Then
                    Dim o As JObject = TryCast(cur, JObject)
                    If o Is Nothing Then Return False
                    Dim p As JProperty = o.Property(s.Name)
                    If p Is Nothing Then
                        o.Add(s.Name, child)
                        cur = o(s.Name)
                    ElseIf last Then
                        p.Value = child
                    Else
                        cur = p.Value
                    End If
                Else
                    Dim a As JArray = TryCast(cur, JArray)
                    If a Is Nothing Then Return False
                    If s.Index >= a.Count Then
                        a.Add(child)
                        cur = a(a.Count - 1)
                    ElseIf last Then
                        a(s.Index) = child
                    Else
                        cur = a(s.Index)
                    End If
                End If
            Next
            Return True
        End Function
    End Module

End Namespace
