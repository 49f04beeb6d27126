Imports System.ServiceProcess
Imports System.Globalization
Imports System.Text
Imports Chilkat.Ftp2
Imports System.Web
Imports System.Web.HttpUtility
Imports Newtonsoft

Public Class clsXML

    ''' <summary>
    ''' One-based read position into the input text, matching InStr and Mid. Each successful extract
    ''' moves it past the closing tag, so elements must be requested in document order unless
    ''' ResetPointer is called between reads.
    ''' </summary>
    Dim XMLPointer As Integer = 1
    ''' <summary>
    ''' Lower-cased copy of XMLString, built lazily on the first extract. Searches run on this copy
    ''' so that tag matching ignores case. Data is then sliced from the original at the same
    ''' positions, which relies on lower-casing keeping the length unchanged.
    ''' </summary>
    Dim XMLLower As String = ""
    Dim XMLLoweredLength As Integer = 0
    Dim XMLLowered As Boolean = False
    ''' <summary>
    ''' Output buffer written by the Append family. It is separate from XMLString, so building
    ''' output never disturbs the input being read.
    ''' </summary>
    Private ReadOnly XMLRM As System.Text.StringBuilder
    ''' <summary>
    ''' Nesting depth of the output, used by XMLIndent. Section start and end calls move it, and
    ''' assigning XML resets it to zero.
    ''' </summary>
    Private XMLLevel As Integer = 0
    Private XMLString As String = ""
    Private XMLExtractUntil As String = ""
    ''' <summary>
    ''' Position of the ExtractUntil boundary tag in XMLLower. Zero means it has not been located
    ''' yet.
    ''' </summary>
    Private XMLExtractUntilPOS As Integer = 0
    Private ReadOnly XMLTerminaltorDefault As String = vbCrLf
    Dim XMLTerminator As String = vbCrLf
    Private XMLIndentChar As Char = vbTab
    ''' <summary>
    ''' When set, the output carries no line terminators and no indentation.
    ''' </summary>
    Private blnEmitSmall As Boolean
    Private blnEmitBlankTags As Boolean = True
    Private ReadOnly strTrimChars() As Char = {" "c, vbTab}

    Public Sub New()

        On Error Resume Next
        ' The output buffer and the Chilkat charset object are created first, and the component is
        ' unlocked, so that the entity encode and decode helpers can use it. On Error Resume Next
        ' lets construction finish even if the unlock call raises.
        XMLRM = New StringBuilder
        CKCharSet = New Chilkat.Charset
        CKCharSet.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")
        blnEmitBlankTags = True    'default this on to preserve old behavior
    End Sub

    Public Property EmitSmall As Boolean
        Get
            Return blnEmitSmall
        End Get
        Set(value As Boolean)
            ' Turning EmitSmall on clears the terminator. Turning it off restores CRLF, which
            ' overwrites any value set earlier through LineTerminator.
            blnEmitSmall = value
            If blnEmitSmall = True Then
                XMLTerminator = ""
            Else
                XMLTerminator = XMLTerminaltorDefault
            End If
        End Set
    End Property

    Public Property EmitBlankTags As Boolean
        Get
            Return blnEmitBlankTags
        End Get
        Set(value As Boolean)
            blnEmitBlankTags = value
        End Set
    End Property

    ''' <summary>
    ''' The terminator also matters on input: the XML setter strips every occurrence of it, so it
    ''' should not be text that can appear inside values.
    ''' </summary>
    Public Property LineTerminator As String
        Get
            Return XMLTerminator
        End Get
        Set(value As String)
            XMLTerminator = value
        End Set
    End Property
    Public Property IndentChar As Char
        Get
            Return XMLIndentChar
        End Get
        Set(value As Char)
            XMLIndentChar = value
        End Set
    End Property

    Public Property XML() As String
        Get
            XML = XMLString
        End Get
        Set(value As String)
            ' Raw tabs, the terminator, CR and LF are all removed, leaving only the
            ' formatting-free markup. Values survive because Append writes tab, CR and LF as the
            ' entities &#x9;, &#xD; and &#xA;, which the extract path later decodes back.
            If Not value Is Nothing Then
                If value.Length > 0 Then
                    XMLString = value
                    'need to remove formating
                    XMLString = XMLString.Replace(vbTab, "")
                    If Not String.IsNullOrEmpty(XMLTerminator) Then
                        XMLString = XMLString.Replace(XMLTerminator, "")
                    End If
                    XMLString = XMLString.Replace(vbCr, "")
                    XMLString = XMLString.Replace(vbLf, "")
                    XMLString = XMLString.Trim(strTrimChars)
                Else
                    XMLString = ""
                End If
            Else
                XMLString = ""
            End If
            ' Clearing the lowered copy and moving the pointer back to 1 makes the next extract
            ' search the new text from its start.
            XMLLowered = False  'force the content to be re-lowered.
            XMLLower = Nothing
            XMLLevel = 0  'reset, if they provide a main block then the complete section should have closing tags.
            XMLPointer = 1  'reset to the start
        End Set
    End Property

    ''' <summary>
    ''' Chilkat charset helper used only for hex entity encoding of non-ASCII output and for HTML
    ''' entity decoding of input.
    ''' </summary>
    Private ReadOnly CKCharSet As Chilkat.Charset

    Public Function GetXML() As String
        Try
            ' Appends accumulate, so each call returns everything written so far.
            Return XMLRM.ToString
        Catch
            Return ""
        End Try
    End Function


    Public Property ExtractUntil As String
        Get
            Return XMLExtractUntil
        End Get
        Set(value As String)
            ' The boundary is stored as a lower-cased open tag. For example, "Items" becomes
            ' "<items>", matching the lower-cased search text. Resetting the position forces
            ' ExtractTag to locate it again.
            If value.Length > 0 Then
                XMLExtractUntil = "<" & value.ToLower & ">"
            Else
                XMLExtractUntil = ""
            End If
            XMLExtractUntilPOS = 0
        End Set
    End Property

    ''' <summary>
    ''' Entity-decodes the tag content unless IsXML is set, in which case the inner markup is
    ''' returned as stored. An element that is missing and one that is empty both give "" and False.
    ''' </summary>
    Public Function Extract(ByRef Var As String, Element As String, Optional IsXML As Boolean = False, Optional IsPassword As Boolean = False) As Boolean
        Try
            Dim Data As String = ExtractTag(Element, IsPassword)
            If Data.Length > 0 Then
                If IsXML = False Then Data = EntityDecodeString(Data)
                Var = Data
                Return True
            Else
                Var = ""
                Return False
            End If
        Catch
            SystemError("clsXML.Extract", "")
            Var = ""
            Return False
        End Try
    End Function

    Private Function EntityDecodeString(Data As String) As String
        Try
            ' A leading character with code 2 marks a hex-packed string for UDecode. Any other
            ' text is decoded by Chilkat after &apos; and &#1A; are converted by hand, and that
            ' branch returns at once. The manual replacements below therefore apply only to
            ' UDecode output. Callers pass non-empty text, so the first-character test always has
            ' a character to read.
            Select Case Asc(Mid(Data, 1, 1))
                Case 2  'our ascii start
                    Data = UDecode(Data)
                Case Else
                    Return XMLEntityDecode(Data.Replace("&apos;", "'").Replace("&#1A;", Chr(26)))
            End Select
            If Data.Contains("&") Then
                Data = Data.Replace("&apos;", "'")
                Data = Data.Replace("&quot;", Chr(34))
                Data = Data.Replace("&lt;", "<")
                Data = Data.Replace("&gt;", ">")
                Data = Data.Replace("&amp;", "&")
            End If
            If Data.Contains("&#") Then
                Data = Data.Replace("&#xD;", vbCr)
                Data = Data.Replace("&#xA;", vbLf)
                Data = Data.Replace("&#x9;", vbTab)
                Data = Data.Replace("&#1A;", Chr(26))
            End If
            Return Data
        Catch
            Return Data
        End Try
    End Function

    Private Function XMLEntityEncode(Data As String) As String
        Try
            Return CKCharSet.EntityEncodeHex(Data)
        Catch
            Return Data
        End Try
    End Function

    Private Function XMLEntityDecode(Data As String) As String
        Try
            Return CKCharSet.HtmlDecodeToStr(Data)
        Catch
            Return Data
        End Try
    End Function


    Public Sub ResetPointer()
        XMLPointer = 1
    End Sub


    ''' <summary>
    ''' The typed overloads share ExtractTag and its pointer movement. A missing or empty element
    ''' sets the variable to zero or false and returns False.
    ''' </summary>
    Public Function Extract(ByRef Var As Integer, Element As String) As Boolean
        Try
            Dim Data As String = ExtractTag(Element)
            If Data.Length > 0 Then
                Var = Data.IntFromString()
                Return True
            Else
                Var = 0
                Return False
            End If
        Catch
            Var = 0
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scratch fields used by XPVar and the Date overload to hold parsed values.
    ''' </summary>
    Private XPString As String = ""
    Private XPShort As Short = 0
    Private XPInteger As Integer = 0
    Private XPLong As Long = 0
    Private XPSingle As Single = 0
    Private XPDouble As Double = 0
    Dim XPDate As Date
    Private XPDecimal As Decimal
    Private XPBoolean As Boolean
    ''' <summary>
    ''' Repeating key for the XOR routines. Its length sets the cycle after which key characters
    ''' repeat.
    ''' </summary>
    Dim CodeKey As String = "kksjj88mmsd sadjjsad jusrugasdsdfhi77hndsbgfSJSDFFDGfudsoiqwewqenjd jsjdasd sdsd8287massdfjsdf fdsjgjdfgnsdf  sdfjjsfwe 2yghwqdgfASsfjf SDFJHHNsjjsdjyeyui38mcjkpkikjqagnd"

    Public Function Extract(ByRef Var As Single, Element As String) As Boolean
        Try
            Dim Data As String = ExtractTag(Element)
            If Data.Length > 0 Then
                Var = Data.SngFromString()
                Return True
            Else
                Var = 0
                Return False
            End If
        Catch
            Var = 0
            Return False
        End Try
    End Function

    Public Function Extract(ByRef Var As Double, Element As String) As Boolean
        Try
            Dim Data As String = ExtractTag(Element)
            If Data.Length > 0 Then
                Var = Data.DblFromString()
                Return True
            Else
                Var = 0
                Return False
            End If
        Catch
            Var = 0
            Return False
        End Try
    End Function

    Public Function Extract(ByRef Var As Boolean, Element As String) As Boolean
        Try
            Dim Data As String = ExtractTag(Element)
            If Data.Length > 0 Then
                Var = Data.BoolFromString()
                Return True
            Else
                Var = False
                Return False
            End If
        Catch
            Var = False
            Return False
        End Try
    End Function

    Public Function Extract(ByRef Var As Date, Element As String) As Boolean
        Try
            Dim Data As String = ExtractTag(Element)
            If Data.Length > 0 Then
                ' The exact formats are tried first with the invariant culture. The second format
                ' is the one Append writes for dates, so values produced by this class take that
                ' branch. Text that matches none of them falls back to culture-dependent parsing
                ' and then to DateValue. If DateValue throws, the Catch sets MinValue and returns
                ' False.
                If Date.TryParseExact(Data, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture,
                              DateTimeStyles.None, XPDate) Then
                    Var = XPDate
                    Return True
                ElseIf Date.TryParseExact(Data, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture,
                              DateTimeStyles.None, XPDate) Then
                    Var = XPDate
                    Return True
                ElseIf Date.TryParseExact(Data, "yyyy-MM-dd", CultureInfo.InvariantCulture,
                              DateTimeStyles.None, XPDate) Then
                    Var = XPDate
                    Return True
                ElseIf Not Date.TryParse(Data, XPDate) Then
                    Var = DateValue(Data)  'old way may not work for en-gb but easier debug of client data enters the log.
                Else
                    Var = XPDate
                End If
                Return True
            Else
                Var = DateTime.MinValue
                Return False
            End If
        Catch
            Var = DateTime.MinValue
            Return False
        End Try
    End Function

    Private Function ExtractTag(Element As String, Optional IsPassword As Boolean = False) As String
        Try
            Dim Start, Ending As Integer
            Dim Data As String
            ' The lowered copy is built once per XML assignment and then reused by every later
            ' search.
            If XMLLowered = False Then
                XMLLower = XMLString.ToLower
                XMLLoweredLength = XMLLower.Length
                XMLLowered = True
            End If
            ' The boundary is located on the first extract after it is set. If it is not found,
            ' the boundary is dropped entirely, so later searches are unbounded.
            If XMLExtractUntil.Length > 0 And XMLExtractUntilPOS = 0 Then
                XMLExtractUntilPOS = InStr(1, XMLLower, XMLExtractUntil)
                If XMLExtractUntilPOS = 0 Then
                    XMLExtractUntil = ""
                End If
            End If
            ' Once the pointer has passed the end of the text, every further extract returns ""
            ' until ResetPointer or a new XML assignment.
            If XMLPointer >= XMLLoweredLength Then Return ""

            Element = Element.ToLower

            Start = InStr(XMLPointer, XMLLower, "<" & Element & ">")
            If Start = 0 Then
                ' The self-closing form is tried only when no open tag exists ahead of the
                ' pointer. The pointer skips its full length: for "name", "<name />" is 8
                ' characters, so Start plus 4 plus 4. The ExtractUntil bound is not applied to
                ' this form.
                Start = InStr(XMLPointer, XMLLower, "<" & Element & " />")
                If Start > 0 Then
                    XMLPointer = Start + Element.Length + 4 'next chars.
                    Return "" 'no data here
                End If
            End If
            ' A start found beyond the boundary tag is treated as not found, which limits reads to
            ' elements that appear before the boundary.
            If XMLExtractUntilPOS > 0 And Start > XMLExtractUntilPOS Then
                Start = 0
            End If
            If Start > 0 Then
                Ending = InStr(Start + 1, XMLLower, "</" & Element & ">")
                If Ending > 0 Then
                    ' Worked example: in "<a><name>Bob</name></a>" with Element "name", Start is 4
                    ' and the content begins at 4+4+2=10. Ending is 13, so the length is 13-10=3,
                    ' giving "Bob". The pointer becomes 13+4+3=20, the first character after
                    ' "</name>".
                    Data = Mid(XMLString, Start + Element.Length + 2, Ending - (Start + Element.Length + 2))
                    XMLPointer = Ending + Element.Length + 3
                Else
                    Return ""  'no ending tag
                End If
            Else
                Return ""
            End If
            If IsPassword = True Then
                ' Values written by AppendPassword carry an "enc:" prefix. The prefix is stripped
                ' and the hex remainder is XOR-decoded. Without the prefix, the text is returned
                ' unchanged.
                If Mid(Data, 1, 4) = "enc:" Then
                    Return XORDecryption(Mid(Data, 5))
                End If
            End If
            Return Data
        Catch
            SystemError("XML.ExtractTag", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw inner markup of an element, for example to assign to another clsXML
    ''' instance's XML property. Unlike ExtractTag, it ignores the ExtractUntil bound and the
    ''' end-of-text check, does not match self-closing tags, and does no decoding. It still advances
    ''' the shared pointer.
    ''' </summary>
    Public Function ExtractBlock(ByRef Var As String, Element As String) As Boolean
        Try
            If XMLLowered = False Then
                XMLLower = XMLString.ToLower
                XMLLoweredLength = XMLLower.Length
                XMLLowered = True
            End If
            Element = Element.ToLower
            Dim Start, Ending As Integer
            Start = InStr(XMLPointer, XMLLower, "<" & Element & ">")
            If Start > 0 Then
                Ending = InStr(Start + 1, XMLLower, "</" & Element & ">")
                If Ending > 0 Then
                    Var = Mid(XMLString, Start + Element.Length + 2, Ending - (Start + Element.Length + 2))
                    XMLPointer = Ending + Element.Length + 3
                    Return True
                Else
                    Var = ""
                    Return False
                End If
            Else
                Var = ""
                Return False
            End If
        Catch
            SystemError("XML.ExtractBlock", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The target type is chosen from the runtime type of Var. Numeric cases rely on implicit
    ''' string conversion, so non-numeric text throws and the Catch returns Nothing.
    ''' </summary>
    Private Function XPVar(ByRef Var As Object, Data As String) As Object
        'need to handle nulls earlier.
        Try
            Select Case VarType(Var)
                Case VariantType.String
                    XPString = Data
                    If XPString.Length > 0 Then
                        XPString = EntityDecodeString(XPString)
                    End If
                    Return XPString
                Case VariantType.Short  '2-byte Integer
                    XPShort = Data
                    Return XPShort
                Case VariantType.Integer   '4-Byte, Signed Integer
                    XPInteger = Data
                    Return XPInteger
                Case VariantType.Long   '8-Byte, Signed Integer
                    XPLong = Data
                    Return XPLong
                Case VariantType.Single
                    XPSingle = Data
                    Return XPSingle
                Case VariantType.Double
                    XPDouble = Data
                    Return XPDouble
                Case VariantType.Decimal   '16-Byte
                    XPDecimal = Data
                    Return XPDecimal
                Case VariantType.Date
                    ' Culture-dependent parsing is tried first. DateFromString is used only when
                    ' that parse fails.
                    If Not Date.TryParse(Data, XPDate) Then
                        XPDate = Data.DateFromString
                    End If
                    Return XPDate
                Case VariantType.Boolean
                    XPBoolean = Data.BoolFromString
                    Return XPBoolean
                Case Else
                    XPString = Data
                    If XPString.Length > 0 Then
                        XPString = EntityDecodeString(XPString)
                    End If
                    Return XPString
            End Select
        Catch
            SystemError("clsXML.XPVar", "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gives the empty value matching Var's runtime type: "" for strings and unknown types, 0 for
    ''' numbers, Date.MinValue for dates and False for booleans.
    ''' </summary>
    Private Function NullVar(ByRef Var As Object) As Object
        On Error Resume Next
        Select Case VarType(Var)
            Case VariantType.String
                Return ""
            Case VariantType.Short, VariantType.Integer, VariantType.Single,
                 VariantType.Double, VariantType.Decimal, VariantType.Long
                Return 0
            Case VariantType.Date
                Return Date.MinValue
            Case VariantType.Boolean
                Return False
            Case Else
                Return ""
        End Select
    End Function
    Public Sub Append(Data As Object, Name As String)
        Try
            Dim strTemp As String = ""
            ' Nothing is treated as an empty string, so it follows the blank-tag rule instead of
            ' failing on VarType.
            If Data Is Nothing Then Data = ""
            Select Case VarType(Data)
                Case VariantType.String
                    If CStr(Data).Length = 0 Then 'we do not store empty elements unless QContent allows it.
                        If blnEmitBlankTags = False Then
                            Exit Sub
                        End If
                    Else
                        ' Ampersand is escaped first so that the & inside entities added later is
                        ' not escaped again. For example, "a<b" becomes "a&lt;b", not
                        ' "a&amp;lt;b". Tab, CR and LF become entities so that they survive the
                        ' formatting strip in the XML setter.
                        strTemp = Replace(Data.ToString, "&", "&amp;")
                        strTemp = strTemp.Replace("'", "&apos;")
                        strTemp = strTemp.Replace(Chr(34), "&quot;")
                        strTemp = strTemp.Replace("<", "&lt;")
                        strTemp = strTemp.Replace(">", "&gt;")
                        strTemp = strTemp.Replace(vbTab, "&#x9;")
                        strTemp = strTemp.Replace(vbCr, "&#xD;")
                        strTemp = strTemp.Replace(vbLf, "&#xA;")
                        strTemp = strTemp.Replace(Chr(26), "&#1A;")
                        ' If any character is above code 127, the whole escaped string is also
                        ' hex-entity encoded by Chilkat.
                        If IsUnicode(strTemp) = True Then
                            strTemp = XMLEntityEncode(strTemp)
                        End If
                    End If
                Case VariantType.Date
                    ' The format matches the second exact pattern tried by the Date overload of
                    ' Extract.
                    strTemp = Format(Data, "yyyy-MM-dd HH:mm:ss")
                Case VariantType.Short, VariantType.Integer, VariantType.Single,
                 VariantType.Double, VariantType.Decimal, VariantType.Long
                    ' Types without a case, and numbers that fail IsNumeric, leave strTemp empty.
                    ' Such values are either skipped or written as a blank tag.
                    If IsNumeric(Data) = False Then Exit Sub
                    strTemp = Data.ToString
                Case VariantType.Boolean
                    If CBool(Data) = True Then
                        strTemp = "true"
                    Else
                        strTemp = "false"
                    End If
            End Select

            If strTemp.Length > 0 Then
                ' Name is inserted as given, without escaping. The element lands at the current
                ' indent depth.
                XMLRM.Append(XMLIndent() & "<" & Name & ">" & strTemp & "</" & Name & ">" & XMLTerminator)
            Else
                If blnEmitBlankTags = True Then
                    XMLRM.Append(XMLIndent() & "<" & Name & " />" & XMLTerminator)
                End If
            End If
        Catch
            SystemError("XML.Append", "")
        End Try
    End Sub

    Public Sub AppendPassword(Data As String, Name As String)
        Try
            If Data Is Nothing Then Data = ""
            If Data.Length > 0 Then
                ' The stored form is "enc:" followed by two hex digits per character, which
                ' ExtractTag reverses when IsPassword is passed.
                XMLRM.Append(XMLIndent() & "<" & Name & ">" & "enc:" & XOREncryption(Data) & "</" & Name & ">" & XMLTerminator)
            Else
                If blnEmitBlankTags = True Then
                    XMLRM.Append(XMLIndent() & "<" & Name & "/>" & XMLTerminator) 'we may use standard metadata from the template so these are blank tags, so careful when using the config to define the template.
                End If
            End If
        Catch
            SystemError("XML.AppendPassword", "")
        End Try
    End Sub
    ''' <summary>
    ''' XML is passed ByRef, so the caller's string loses its LF characters. Each CR-separated line
    ''' is trimmed of spaces and re-indented at the current depth, which flattens any relative
    ''' indentation inside the block. Blank lines are dropped.
    ''' </summary>
    Public Sub AppendXML(ByRef XML As String, Optional SectionName As String = "")
        Try
            If XML Is Nothing Then XML = ""
            If XML.Length > 0 Then
                XML = XML.Replace(vbLf, "")
                If SectionName.Length > 0 Then
                    XMLSectionStart(SectionName)
                End If
                Dim Lines() As String = Split(XML, vbCr)
                Dim strTemp As String
                For intC = 0 To UBound(Lines)
                    strTemp = Lines(intC).Trim(" "c)
                    If strTemp.Length > 0 Then
                        XMLRM.Append(XMLIndent() & strTemp & XMLTerminator)
                    End If
                Next
                If SectionName.Length > 0 Then
                    XMLSectionEnd(SectionName)
                End If
            End If
        Catch
            SystemError("XML.AppendXML", "")
        End Try
    End Sub
    ''' <summary>
    ''' Output is written in call order, so the header must be added before any element for it to
    ''' come first.
    ''' </summary>
    Public Sub XMLAddHeader()
        XMLRM.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & " ?>" & XMLTerminator)
    End Sub
    Private Function XMLIndent() As String
        If blnEmitSmall = False Then
            If XMLLevel > 0 Then
                ' One indent character per nesting level. For example, at depth 2 with the default
                ' tab, two tabs are written.
                Return New String(XMLIndentChar, XMLLevel)
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    Public Sub XMLSectionStart(Name As String)
        Try
            XMLRM.Append(XMLIndent() & "<" & Name & ">" & XMLTerminator)
            ' The depth increases after the open tag is written, so the tag itself sits at the
            ' outer level and its children one level deeper.
            XMLLevel += 1
        Catch
            SystemError("XMLSectionStart", "")
        End Try
    End Sub
    Public Sub XMLSectionEnd(Name As String)
        Try
            If XMLLevel > 0 Then
                ' The depth decreases before the close tag is written, so the close tag lines up
                ' with its open tag. The depth never goes below zero.
                XMLLevel -= 1
            End If
            XMLRM.Append(XMLIndent() & "</" & Name & ">" & XMLTerminator)
        Catch
            SystemError("XMLSectionEnd", "")
        End Try
    End Sub
    Private Function IsUnicode(Text As String) As Boolean
        Dim intChar As Integer
        Try
            For intC = 1 To Text.Length
                intChar = AscW(Mid(Text, intC, 1))
                ' Any character above code 127 marks the text as needing entity encoding. The
                ' check stops at the first such character.
                If intChar > 127 Or intChar < 0 Then
                    Return True
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function
    Private Function UDecode(Text As String) As String
        Dim strChar As String
        Dim intChar As Integer
        Try
            If Text.Length > 0 Then
                If Asc(Mid(Text, 1, 1)) = 2 Then
                    Dim SBU As New StringBuilder
                    ' After the code-2 marker, every 4 hex digits form one UTF-16 character. For
                    ' example, marker plus "0041" gives Val("&h0041") = 65, which is "A". Zero
                    ' values are skipped.
                    For intC = 2 To Text.Length Step 4
                        strChar = Mid(Text, intC, 4)
                        intChar = Val("&h" & strChar)
                        If intChar <> 0 Then
                            SBU.Append(ChrW(intChar))
                        End If

                    Next
                    Return SBU.ToString
                Else
                    Return Text
                End If
            Else
                Return Text
            End If
        Catch
            Return Text
        End Try
    End Function
    Private Function XORDecryption(DataIn As String) As String
        Dim bytPass, bytChar As Integer
        Try
            Dim SBX As New StringBuilder
            ' Each 2-digit hex pair is read back, and the key index uses the same formula as
            ' encryption: pair 1 uses key character 2, and the pair whose number equals the key
            ' length wraps to key character 1.
            For intC = 1 To DataIn.Length \ 2
                bytPass = Val("&H" & Mid(DataIn, (2 * intC) - 1, 2))
                bytChar = Asc(Mid(CodeKey, (intC Mod CodeKey.Length) + 1, 1))  'add the 1 to avoid the .net issue of asc based counters (start at 0)
                SBX.Append(Chr(bytPass Xor bytChar))
            Next
            Return SBX.ToString  'restore original string
        Catch
            Return DataIn
        End Try
    End Function

    Private Function XOREncryption(DataIn As String) As String
        Try
            Dim SBX As New StringBuilder
            Dim intData, intCode As Integer
            Dim strHex As String
            For intC = 1 To DataIn.Length
                intData = Asc(Mid(DataIn, intC, 1))
                ' The character at position intC is XORed with the key character at (intC Mod key
                ' length)+1.
                intCode = Asc(Mid(CodeKey, (intC Mod CodeKey.Length) + 1, 1)) 'add the 1 to avoid the .net issue of asc based counters (start at 0)
                strHex = Hex(intData Xor intCode)
                ' Results below 16 are zero-padded so that each character takes exactly two hex
                ' digits. For example, a value of 10 becomes "0A", which keeps the output length
                ' at twice the input length as the decoder expects.
                If strHex.Length = 1 Then strHex = "0" & strHex
                SBX.Append(strHex)
            Next
            Return SBX.ToString
        Catch
            Return DataIn
        End Try
    End Function


End Class
