' Stand-in for Chilkat's Xml (Chilkat .NET is not served here): an XML tree on the framework's XmlDocument,
' read without namespace processing so prefixed names need no declarations. An Xml object points at one
' element of the tree (the "current node"); the members act on it or on the tree below it. Emitting is done
' here: elements without children as <tag/>, an element holding only text on one line, others with their
' children indented on lines of their own (EmitCompact = False) or all on one line.
Imports System.IO
Imports System.Xml

Namespace Chilkat

    Public Class Xml
        Private Doc As XmlDocument
        Private Node As XmlElement
        Private ReadOnly CdataNodes As New HashSet(Of XmlElement)

        Public Property EmitCompact As Boolean = False

        ''' <summary>Loads the text, trimming whitespace from the ends of the text content.</summary>
        Public Function LoadXml(XmlData As String) As Boolean
            Return LoadXml2(XmlData, True)
        End Function

        Public Function LoadXml2(XmlData As String, AutoTrim As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(XmlData) Then Return False
            Try
                Dim d As New XmlDocument With {.PreserveWhitespace = False}
                Using reader As New XmlTextReader(New StringReader(XmlData)) With {
                    .Namespaces = False, .DtdProcessing = DtdProcessing.Ignore, .WhitespaceHandling = WhitespaceHandling.Significant}
                    d.Load(reader)
                End Using
                If d.DocumentElement Is Nothing Then Return False
                Doc = d
                Node = d.DocumentElement
                CdataNodes.Clear()
                If AutoTrim Then
                    For Each t As XmlNode In Doc.SelectNodes("//text()")
                        t.Value = t.Value.Trim
                    Next
                End If
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        ''' <summary>The tag of the current node.</summary>
        Public ReadOnly Property Tag As String
            Get
                Return If(Node Is Nothing, Nothing, Node.Name)
            End Get
        End Property

        ''' <summary>The text content of the current node (its own text, not that of child elements).</summary>
        Public ReadOnly Property Content As String
            Get
                Return If(Node Is Nothing, Nothing, TextOf(Node))
            End Get
        End Property

        Private Shared Function TextOf(e As XmlElement) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As XmlNode In e.ChildNodes
                If TypeOf c Is XmlCharacterData AndAlso Not TypeOf c Is XmlComment Then sb.Append(c.Value)
            Next
            Return sb.ToString
        End Function

        ''' <summary>When True, the content of the current node is emitted as a CDATA section.</summary>
        Public Property Cdata As Boolean
            Get
                Return Node IsNot Nothing AndAlso CdataNodes.Contains(Node)
            End Get
            Set(value As Boolean)
                If Node Is Nothing Then Return
                If value Then CdataNodes.Add(Node) Else CdataNodes.Remove(Node)
            End Set
        End Property

        Public ReadOnly Property NumAttributes As Integer
            Get
                Return If(Node Is Nothing, 0, Node.Attributes.Count)
            End Get
        End Property

        Public Function GetAttributeName(Index As Integer) As String
            If Node Is Nothing OrElse Index < 0 OrElse Index >= Node.Attributes.Count Then Return Nothing
            Return Node.Attributes(Index).Name
        End Function

        Public Function GetAttributeValue(Index As Integer) As String
            If Node Is Nothing OrElse Index < 0 OrElse Index >= Node.Attributes.Count Then Return Nothing
            Return Node.Attributes(Index).Value
        End Function

        Public Function RemoveAllAttributes() As Boolean
            If Node Is Nothing Then Return False
            Node.Attributes.RemoveAll()
            Return True
        End Function

        ''' <summary>Moves the current node to the root element.</summary>
        Public Sub GetRoot2()
            If Doc IsNot Nothing Then Node = Doc.DocumentElement
        End Sub

        Private Function Subtree() As IEnumerable(Of XmlElement)
            If Node Is Nothing Then Return New List(Of XmlElement)
            Dim list As New List(Of XmlElement) From {Node}
            list.AddRange(Node.SelectNodes(".//*").Cast(Of XmlElement))
            Return list
        End Function

        ''' <summary>Removes the attribute from the current node and every element below it; returns how many went.</summary>
        Public Function PruneAttribute(AttrName As String) As Integer
            Dim count As Integer
            For Each e As XmlElement In Subtree()
                If e.HasAttribute(AttrName) Then
                    e.RemoveAttribute(AttrName)
                    count += 1
                End If
            Next
            Return count
        End Function

        ''' <summary>Removes every element with the tag (and all it holds) below the current node; returns how many went.</summary>
        Public Function PruneTag(TagName As String) As Integer
            Dim count As Integer
            For Each e As XmlElement In Subtree().Skip(1).ToList
                If e.Name = TagName AndAlso e.ParentNode IsNot Nothing AndAlso IsBelow(e, Node) Then
                    e.ParentNode.RemoveChild(e)
                    count += 1
                End If
            Next
            Return count
        End Function

        Private Shared Function IsBelow(Element As XmlNode, Ancestor As XmlNode) As Boolean
            Dim p As XmlNode = Element.ParentNode
            Do While p IsNot Nothing
                If p Is Ancestor Then Return True
                p = p.ParentNode
            Loop
            Return False
        End Function

        ''' <summary>Cleans the tree below the current node. Directives, comma separated: ContentTrimEnds,
        ''' ContentTrimInside (whitespace runs become one space; CDATA is left as it is), AttrTrimEnds, AttrTrimInside, LowercaseTag,
        ''' LowercaseAttrs.</summary>
        Public Sub Scrub(Directives As String)
            If Node Is Nothing OrElse Directives Is Nothing Then Return
            Dim set1 As New HashSet(Of String)(Directives.Split(","c).Select(Function(s) s.Trim.ToLowerInvariant))
            Dim contentEnds As Boolean = set1.Contains("contenttrimends")
            Dim contentInside As Boolean = set1.Contains("contenttriminside")
            Dim attrEnds As Boolean = set1.Contains("attrtrimends")
            Dim attrInside As Boolean = set1.Contains("attrtriminside")
            Dim lowerTag As Boolean = set1.Contains("lowercasetag")
            Dim lowerAttrs As Boolean = set1.Contains("lowercaseattrs")
            For Each e As XmlElement In Subtree().ToList
                For Each c As XmlNode In e.ChildNodes
                    If TypeOf c Is XmlText Then
                        c.Value = Tidy(c.Value, contentEnds, contentInside)
                    End If
                Next
                For Each a As XmlAttribute In e.Attributes.Cast(Of XmlAttribute).ToList
                    a.Value = Tidy(a.Value, attrEnds, attrInside)
                    If lowerAttrs AndAlso a.Name <> a.Name.ToLowerInvariant Then
                        e.Attributes.Remove(a)
                        e.SetAttribute(a.Name.ToLowerInvariant, a.Value)
                    End If
                Next
                If lowerTag AndAlso e.Name <> e.Name.ToLowerInvariant Then Rename(e, e.Name.ToLowerInvariant)
            Next
        End Sub

        Private Shared Function Tidy(Value As String, Ends As Boolean, Inside As Boolean) As String
            If Inside Then Value = Text.RegularExpressions.Regex.Replace(Value, "\s+", " ")
            If Ends Then Value = Value.Trim
            Return Value
        End Function

        Private Sub Rename(e As XmlElement, NewName As String)
            Dim n As XmlElement = Doc.CreateElement(NewName)
            For Each a As XmlAttribute In e.Attributes.Cast(Of XmlAttribute).ToList
                n.Attributes.Append(DirectCast(a.CloneNode(True), XmlAttribute))
            Next
            Do While e.HasChildNodes
                n.AppendChild(e.FirstChild)
            Loop
            e.ParentNode.ReplaceChild(n, e)
            If Node Is e Then Node = n
            If CdataNodes.Remove(e) Then CdataNodes.Add(n)
        End Sub

        ''' <summary>Moves the current node to the next element of a depth-first walk of the tree below the node
        ''' where the walk started; False when the walk is over, and the current node is then that start node
        ''' again. The walk's state is kept in SbState as the child positions of the start and current nodes;
        ''' an empty SbState starts a new walk.</summary>
        Public Function NextInTraversal2(SbState As StringBuilder) As Boolean
            If Node Is Nothing OrElse SbState Is Nothing Then Return False
            Dim state As String = SbState.GetAsString
            Dim start As XmlElement
            If String.IsNullOrEmpty(state) Then
                start = Node
            Else
                Dim parts As String() = state.Split("|"c)
                start = FromPath(parts(0))
                If start Is Nothing Then Return False
            End If
            Dim nextNode As XmlElement = FirstChildElement(Node)
            If nextNode Is Nothing Then
                Dim cur As XmlElement = Node
                Do While cur IsNot Nothing AndAlso cur IsNot start
                    nextNode = NextSiblingElement(cur)
                    If nextNode IsNot Nothing Then Exit Do
                    cur = TryCast(cur.ParentNode, XmlElement)
                Loop
            End If
            If nextNode Is Nothing OrElse Not IsBelow(nextNode, start) Then
                Node = start
                SbState.SetString("")
                Return False
            End If
            Node = nextNode
            SbState.SetString(PathOf(start) & "|" & PathOf(nextNode))
            Return True
        End Function

        Private Shared Function FirstChildElement(e As XmlElement) As XmlElement
            For Each c As XmlNode In e.ChildNodes
                If TypeOf c Is XmlElement Then Return DirectCast(c, XmlElement)
            Next
            Return Nothing
        End Function

        Private Shared Function NextSiblingElement(e As XmlElement) As XmlElement
            Dim s As XmlNode = e.NextSibling
            Do While s IsNot Nothing
                If TypeOf s Is XmlElement Then Return DirectCast(s, XmlElement)
                s = s.NextSibling
            Loop
            Return Nothing
        End Function

        Private Function PathOf(e As XmlElement) As String
            Dim steps As New List(Of String)
            Do While e IsNot Nothing AndAlso e IsNot Doc.DocumentElement
                Dim parent As XmlElement = TryCast(e.ParentNode, XmlElement)
                If parent Is Nothing Then Exit Do
                steps.Insert(0, parent.ChildNodes.OfType(Of XmlElement).ToList.IndexOf(e).ToString)
                e = parent
            Loop
            Return String.Join(",", steps)
        End Function

        Private Function FromPath(Path As String) As XmlElement
            Dim e As XmlElement = Doc.DocumentElement
            If Path.Length = 0 Then Return e
            For Each s As String In Path.Split(","c)
                Dim kids As List(Of XmlElement) = e.ChildNodes.OfType(Of XmlElement).ToList
                Dim i As Integer
                If Not Integer.TryParse(s, i) OrElse i < 0 OrElse i >= kids.Count Then Return Nothing
                e = kids(i)
            Next
            Return e
        End Function

        ''' <summary>The XML of the current node and all below it; from the root it starts with the XML declaration.</summary>
        Public Function GetXml() As String
            If Node Is Nothing Then Return Nothing
            Dim sb As New System.Text.StringBuilder
            Dim nl As String = If(EmitCompact, "", vbCrLf)
            If Node Is Doc.DocumentElement Then sb.Append("<?xml version=""1.0"" encoding=""utf-8""?>").Append(vbCrLf)
            Write(sb, Node, 0, nl)
            Return sb.ToString
        End Function

        Private Sub Write(sb As System.Text.StringBuilder, e As XmlElement, Level As Integer, Nl As String)
            Dim pad As String = If(Nl.Length = 0, "", New String(" "c, Level * 4))
            sb.Append(pad).Append("<"c).Append(e.Name)
            For Each a As XmlAttribute In e.Attributes
                sb.Append(" "c).Append(a.Name).Append("=""").Append(Escape(a.Value, True)).Append(""""c)
            Next
            Dim asCdata As Boolean = CdataNodes.Contains(e)
            If Not e.HasChildNodes AndAlso Not asCdata Then
                sb.Append("/>").Append(Nl)
                Return
            End If
            sb.Append(">"c)
            Dim hasElements As Boolean = e.ChildNodes.OfType(Of XmlElement).Any
            If Not hasElements Then
                If asCdata Then
                    sb.Append("<![CDATA[").Append(TextOf(e).Replace("]]>", "]]]]><![CDATA[>")).Append("]]>")
                Else
                    For Each c As XmlNode In e.ChildNodes
                        WriteLeaf(sb, c)
                    Next
                End If
                sb.Append("</").Append(e.Name).Append(">"c).Append(Nl)
                Return
            End If
            sb.Append(Nl)
            Dim innerPad As String = If(Nl.Length = 0, "", New String(" "c, (Level + 1) * 4))
            For Each c As XmlNode In e.ChildNodes
                If TypeOf c Is XmlElement Then
                    Write(sb, DirectCast(c, XmlElement), Level + 1, Nl)
                Else
                    sb.Append(innerPad)
                    WriteLeaf(sb, c)
                    sb.Append(Nl)
                End If
            Next
            sb.Append(pad).Append("</").Append(e.Name).Append(">"c).Append(Nl)
        End Sub

        Private Shared Sub WriteLeaf(sb As System.Text.StringBuilder, c As XmlNode)
            If TypeOf c Is XmlCDataSection Then
                sb.Append("<![CDATA[").Append(c.Value.Replace("]]>", "]]]]><![CDATA[>")).Append("]]>")
            ElseIf TypeOf c Is XmlComment Then
                sb.Append("<!--").Append(c.Value).Append("-->")
            ElseIf TypeOf c Is XmlCharacterData Then
                sb.Append(Escape(c.Value, False))
            End If
        End Sub

        Private Shared Function Escape(Value As String, InAttribute As Boolean) As String
            Value = Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
            If InAttribute Then Value = Value.Replace("""", "&quot;")
            Return Value
        End Function
    End Class

End Namespace
