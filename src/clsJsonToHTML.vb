' Turns JSON text or CSV text into HTML tables, either as a whole page or as a fragment. JSON goes
' through HtmlFromJson to HtmlTableFromJson, which walks the parsed tokens with
' GetObjectJson2Html, GetArrayJson2Html and AppendJProperty; these call each other recursively,
' and GetValue and GetDate format the leaf values. CSV goes through HtmlTableFromCSVFormatted to
' HtmlTableFromCSV, which builds a grid-style Markdown table in MarkdownFromCSV and has
' clsMarkDownToHTML render it. Bootstrap classes are then spliced into the table tags. Two fields
' are shared state: blnConvertCamel is set per JSON call and read by PropertyName, and
' CSVColumnLengths exists only during a MarkdownFromCSV call, for MDTableCell and MDTableLine.
' Errors are swallowed: public members return an empty string, and the JSON helpers return an
' error paragraph.
Imports Newtonsoft.Json.Linq
Imports System.Runtime.CompilerServices
Imports System.Web

Public Class clsJsonToHTML
    ''' <summary>
    ''' Overwritten at the start of every HtmlFromJson call and read by PropertyName at each level
    ''' of the recursive table building, so one setting applies to the whole document being
    ''' converted.
    ''' </summary>
    Private blnConvertCamel As Boolean
    Private ReadOnly Property PageHtmlBS As String
        Get
            Return "<!doctype html>
<html>
  <head>
    <meta charset=""utf-8"">
    <meta name=""viewport"" content=""width=device-width, initial-scale=1, shrink-to-fit=no"">
    <link rel=""stylesheet"" href=""https://cdn.jsdelivr.net/npm/bootstrap@4.5.3/dist/css/bootstrap.min.css"" integrity=""sha384-TX8t27EcRE3e/ihU7zmQxVncDAy5uIKz4rEkgIXeMed4M0jlfIDPvg6uqKI2xXr2"" crossorigin=""anonymous"">
    <title>%title%</title>
    %style%
  </head>
  <body%bodystyle%>
  	<div class=""container-fluid"">
        %content%
    </div>
  </body>
</html>"
        End Get
    End Property
    ''' <summary>
    ''' Page template whose %title%, %style% and %content% placeholders are filled in by the public
    ''' converters through plain string replacement.
    ''' </summary>
    Private ReadOnly Property PageHtml As String
        Get
            Return "<!doctype html>
 <html>
   <head>
     <meta charset=""utf-8"">
     <meta name=""viewport"" content=""width=device-width, initial-scale=1, shrink-to-fit=no"">
     <title>%title%</title>
     %style%
   </head>
   <body>
   %content%
  </body>
</html>"
        End Get
    End Property


    ''' <summary>
    ''' Default property, so an instance can be indexed directly with the JSON and options. Steps:
    ''' build the optional style block, fill in the content and title, re-indent, and only then
    ''' insert the style. Indent trims every line, so inserting the CSS last keeps its own line
    ''' layout intact.
    ''' </summary>
    Default Public ReadOnly Property HtmlFromJson(Json As String, ConvertPropertyNames As Boolean, Title As String, Optional FullPage As Boolean = True, Optional AddDefaultStyles As Boolean = False, Optional CSS As String = "", Optional BorderColor As String = "") As String
        Get
            Try
                Dim strPage As String = PageHtml
                blnConvertCamel = ConvertPropertyNames
                Dim strStyle As String = ""
                ' Optional built-in stylesheet from the project resources; caller CSS is appended
                ' after it, so caller rules come later and win on equal specificity.
                If AddDefaultStyles Then strStyle = My.Resources.tablecss
                If Not String.IsNullOrEmpty(CSS) Then
                    If strStyle.Length > 0 Then strStyle &= vbCrLf
                    strStyle &= CSS
                End If
                ' The border colour is applied by replacing every occurrence of the literal
                ' #dfe2e5 in the combined CSS, including any occurrence in caller-supplied CSS.
                If BorderColor.Length > 0 Then strStyle = strStyle.Replace("#dfe2e5", BorderColor)
                ' The style element is only produced when there is some CSS, so an empty style tag
                ' is never emitted.
                If strStyle.Length > 0 Then strStyle = $"<style>{vbCrLf}{strStyle}{vbCrLf}</style>{vbCrLf}"
                ' In fragment mode the template shrinks to style plus content, so the page title
                ' is dropped; HtmlTableFromJson still emits the title as an h2 heading.
                If Not FullPage Then strPage = "%style%%content%"
                strPage = strPage.Replace("%content%", HtmlTableFromJson(Json, Title))
                strPage = strPage.Replace("%title%", Title.HTMLEncode)
                strPage = Indent(strPage)
                strPage = strPage.Replace("%style%", strStyle)
                Return strPage
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' CSV counterpart of HtmlFromJson, driven by a settings object. It renders the CSV as an HTML
    ''' table and can decorate it with Bootstrap table classes, a caption and a responsive wrapper.
    ''' </summary>
    Public ReadOnly Property HtmlTableFromCSVFormatted(Settings As clsActionCSVToHtml, Optional BorderColor As String = "") As String
        Get
            Try
                Dim strPage As String = PageHtml
                Dim strStyle As String = ""
                ' The built-in stylesheet is skipped whenever Bootstrap is chosen, because the
                ' Bootstrap classes then style the table.
                If Settings.UseDefaultCSS And Not Settings.UseBootStrap Then strStyle = My.Resources.tablecss
                If Not String.IsNullOrEmpty(Settings.CSS) Then
                    If strStyle.Length > 0 Then strStyle &= vbCrLf
                    strStyle &= Settings.CSS
                End If
                If BorderColor.Length > 0 Then strStyle = strStyle.Replace("#dfe2e5", BorderColor)
                If strStyle.Length > 0 Then strStyle = $"<style>{vbCrLf}{strStyle}{vbCrLf}</style>{vbCrLf}"
                If Not Settings.FullHtml Then strPage = "%style%%content%"
                Dim strTable As String = HtmlTableFromCSV(Settings.CSV)
                ' When the rendered HTML starts with a paragraph, for example CSV whose lines all
                ' have a single column, every p element is turned into a one-cell header-only
                ' table. This makes that text appear in the same table styling as the data.
                If strTable.StartsWith("<p>") Then
                    strTable = strTable.Replace("<p>", $"<table>{vbCrLf}<thead>{vbCrLf}<tr>{vbCrLf}<th>{vbCrLf}")
                    strTable = strTable.Replace("</p>", $"{vbCrLf}</th>{vbCrLf}</tr>{vbCrLf}</thead>{vbCrLf}</table>{vbCrLf}")
                End If
                If Settings.UseBootStrap Then
                    Dim strClass As String = "table"
                    ' Colour class example: BootStrapColor "Dark" gives "table table-dark", while
                    ' an empty value or "default" (any case) leaves just "table".
                    If Settings.BootStrapColor.Length > 0 AndAlso Settings.BootStrapColor.ToLower <> "default" Then strClass &= $" table-{Settings.BootStrapColor.ToLower}"
                    If Settings.BootStrapSmall Then strClass &= " table-sm small"
                    If Settings.BootStrapStriped Then strClass &= " table-striped"
                    If Settings.BootStrapBordered Then strClass &= " table-bordered"
                    If Settings.BootStrapHover Then strClass &= " table-hover"
                    If Settings.Title.Length > 0 Then strClass &= " caption-top"
                    Dim strResponsive As String = ""
                    If Settings.BootStrapResponsive Then strResponsive = $"<div class=""table-responsive"">{vbCrLf}"
                    ' Every table tag in the output is replaced, so each table gets the same id,
                    ' classes, optional responsive opening div and caption. Example: Title "Sales"
                    ' with small and striped set gives class "table table-sm small table-striped
                    ' caption-top" followed by an HTML-encoded caption.
                    strTable = strTable.Replace("<table>", $"{strResponsive}<table id=""taMessages"" class=""{strClass}"">{IIf(Settings.Title.Length > 0, $"{vbCrLf}<caption>{Settings.Title.HTMLEncode}</caption>{vbCrLf}", "")}")
                    ' Closes the responsive wrapper opened in the replacement above, after every
                    ' table.
                    If Settings.BootStrapResponsive Then strTable = strTable.Replace("</table>", $"</table>{vbCrLf}</div>{vbCrLf}")
                    ' The Bootstrap stylesheet and script are only added for full pages, and they
                    ' are appended after the style element so both land in the head. A fragment
                    ' relies on the host page to load Bootstrap.
                    If Settings.FullHtml Then
                        strStyle &= "<link href=""https://cdn.jsdelivr.net/npm/bootstrap@5.0.2/dist/css/bootstrap.min.css"" rel=""stylesheet"" integrity=""sha384-EVSTQN3/azprG1Anm3QDgpJLIm9Nao0Yz1ztcQTwFspd3yD65VohhpuuCOmLASjC"" crossorigin=""anonymous"">" & vbCrLf
                        strStyle &= "<script src=""https://cdn.jsdelivr.net/npm/bootstrap@5.0.2/dist/js/bootstrap.bundle.min.js"" integrity=""sha384-MrcW6ZMFYlzcLA8Nl+NtUVF0sA7MsXsP1UyJoMp4YLEuNSfAP+JcXn/tWtIaxVXM"" crossorigin=""anonymous""></script>" & vbCrLf
                    End If
                End If
                strPage = strPage.Replace("%content%", strTable)
                strPage = strPage.Replace("%title%", Settings.Title.HTMLEncode)
                ' Unlike HtmlFromJson, the style is substituted before Indent, so the CSS lines
                ' here are trimmed and re-indented along with the rest of the page.
                strPage = strPage.Replace("%style%", strStyle)
                strPage = Indent(strPage)
                Return strPage
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Renders CSV as HTML in two steps: MarkdownFromCSV with the first line as headers, then
    ''' clsMarkDownToHTML. Empty input or any failure yields an empty string.
    ''' </summary>
    Public ReadOnly Property HtmlTableFromCSV(CSVData As String) As String
        Get
            Try
                If String.IsNullOrEmpty(CSVData) Then Return ""
                Dim strMD As String = MarkdownFromCSV(CSVData, False)
                Dim obj As New clsMarkDownToHTML
                Dim strResult As String = obj.HTMLFromMarkDown(strMD, False, False, False)
                Return strResult
            Catch
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Builds a grid-style Markdown table from CSV text. Lines that parse to a single column are
    ''' kept as plain text around the table, and multi-column lines form the table. Column widths,
    ''' alignment and multi-line cells are laid out so every border lines up.
    ''' </summary>
    Public ReadOnly Property MarkdownFromCSV(CSVData As String, Optional NoHeaders As Boolean = False) As String
        Get
            Try
                Dim strResult As String
                If String.IsNullOrEmpty(CSVData) Then Return ""
                If CSVData.Trim.Length = 0 Then Return ""
                ' Splits into lines on CRLF except inside double quotes, so a quoted cell spanning
                ' several lines stays in one record.
                Dim lstData As List(Of String) = CSVData.SplitToListExceptDoubleQuoted(vbCrLf, False, True)
                Dim csv As New Chilkat.Csv
                Dim strLine As String
                Dim blnCSV As Boolean
                Dim intMaxColumns As Integer
                Dim sbPre As New Text.StringBuilder
                ' First pass finds the widest parseable non-blank line, so the second pass can pad
                ' shorter rows to the same column count.
                For Each strLine In lstData
                    If strLine.Trim.Length = 0 Then Continue For
                    Dim blnImportLine As Boolean = csv.LoadFromString(strLine)
                    If blnImportLine AndAlso csv.NumColumns > intMaxColumns Then intMaxColumns = csv.NumColumns
                Next
                Dim sbData As New Text.StringBuilder
                ' Second pass: single-column lines go to sbPre as text. The first multi-column
                ' line drops a %%CSV%% marker into sbPre, once, marking where the finished table
                ' is later substituted; text lines after that marker follow the table.
                For Each strLine In lstData
                    If strLine.Length = 0 Then Continue For
                    Dim blnImportLine As Boolean = csv.LoadFromString(strLine)
                    If blnImportLine Then
                        If csv.NumColumns = 1 Then
                            sbPre.AppendLine(strLine.Trim)
                        Else
                            If Not blnCSV Then
                                If sbPre.Length > 0 Then sbPre.AppendLine()
                                sbPre.AppendLine("%%CSV%%")
                                sbPre.AppendLine()
                                blnCSV = True
                            End If
                            ' Pads short rows with trailing commas, e.g. with intMaxColumns 4 the
                            ' line "a,b" gets ",," appended and parses to 4 columns, so the
                            ' combined CSV is rectangular.
                            If csv.NumColumns < intMaxColumns Then
                                sbData.Append(strLine)
                                sbData.AppendLine(New String(","c, intMaxColumns - csv.NumColumns))
                            Else
                                sbData.AppendLine(strLine)
                            End If

                        End If
                    End If
                Next
                CSVData = sbData.ToString
                If CSVData.Length > 0 Then
                    Dim sbTableSeps As New Text.StringBuilder
                    Dim sbHeaderSeps As New Text.StringBuilder
                    Dim sbHeaderNames As New Text.StringBuilder
                    Dim sbLine As New Text.StringBuilder
                    Dim csv2 As New Chilkat.Csv
                    ' Unless NoHeaders is set, the first line supplies the column names. AutoTrim
                    ' strips spaces around cell values before widths are measured.
                    csv2.HasColumnNames = Not NoHeaders
                    csv2.AutoTrim = True
                    If Not csv2.LoadFromString(CSVData) Then Return ""
                    Dim intCol, intRow As Integer
                    ' Both values are last indexes, not counts. intColumns below zero means no
                    ' usable columns, and intRows of -1 means only a header line was present.
                    Dim intColumns As Integer = csv2.NumColumns - 1
                    Dim intRows As Integer = csv2.NumRows - 1
                    Dim strV, strK As String
                    Dim lstCells As New List(Of String)
                    Dim lstColumnDataTypes As New List(Of String)
                    ' With no columns, the result is empty.
                    If intColumns < 0 Then Return ""
                    ' Created fresh for each call and released again before returning. MDTableCell
                    ' and MDTableLine read it, so they only work inside this method.
                    CSVColumnLengths = New List(Of Integer)
                    Dim intCellLength, intLineLength As Integer
                    ' Only the first data row decides each column's alignment: numeric values are
                    ' right-aligned ("R"), dates are centred ("C"), and everything else, including
                    ' empty cells, is left-aligned ("L"). Widths start from that cell's longest
                    ' line, or 2 when it is empty.
                    For intCol = 0 To intColumns
                        strV = csv2.GetCell(0, intCol)
                        If Not String.IsNullOrEmpty(strV) Then
                            If IsNumeric(strV) Then
                                lstColumnDataTypes.Add("R")
                            ElseIf strV.IsValidDate Then
                                lstColumnDataTypes.Add("C")
                            Else
                                lstColumnDataTypes.Add("L")
                            End If
                            CSVColumnLengths.Add(LongestLineLength(strV))
                        Else
                            lstColumnDataTypes.Add("L")
                            CSVColumnLengths.Add(2)
                        End If
                    Next
                    ' Widens each column to the longest single line of any cell. The width is
                    ' measured after the same mailto prefixing and Markdown escaping that
                    ' MDTableCell applies, so padding matches the text actually written.
                    For intRow = 0 To intRows
                        For intCol = 0 To intColumns
                            strV = csv2.GetCell(intRow, intCol)
                            intLineLength = LongestLineLength(strV)
                            If intLineLength > CSVColumnLengths(intCol) Then CSVColumnLengths(intCol) = intLineLength
                        Next
                    Next
                    ' Three lines are built together: sbLine is the header row, sbHeaderSeps is
                    ' the "=" rule under the header, and sbTableSeps is the "-" rule used as the
                    ' top border and after every data row.
                    sbHeaderSeps.Append("+")
                    sbTableSeps.Append("+")
                    sbLine.Append("|")
                    For intCol = 0 To intColumns
                        If Not NoHeaders Then
                            strK = csv2.GetColumnName(intCol).CamelCaseToWords
                            strK = strK.EscapeMarkDown(True)
                        Else
                            strK = $"col{intCol}"
                        End If
                        intLineLength = strK.Length
                        ' A header gives a width of at least 2. Whichever is larger, header or
                        ' data, becomes the final column width, and both the header cell and the
                        ' rules use it.
                        If intLineLength < 2 Then intLineLength = 2
                        If intLineLength > CSVColumnLengths(intCol) Then
                            CSVColumnLengths(intCol) = intLineLength
                        Else
                            intLineLength = CSVColumnLengths(intCol)
                        End If
                        sbLine.Append($" {strK.PadRight(intLineLength)} ")
                        ' Two is added for the single space on each side of every cell, so each
                        ' rule segment spans exactly the text between two "|" characters.
                        intLineLength += 2
                        ' Alignment colons take the place of edge characters so the segment length
                        ' does not change. For a width of 5 (segment 7): "L" gives "-------", "R"
                        ' gives "------:" and "C" gives ":-----:".
                        Select Case lstColumnDataTypes(intCol)
                            Case "L"
                                For intRow = 1 To intLineLength
                                    sbHeaderSeps.Append("=")
                                    sbTableSeps.Append("-")
                                Next
                            Case "R"
                                For intRow = 1 To intLineLength - 1
                                    sbHeaderSeps.Append("=")
                                    sbTableSeps.Append("-")
                                Next
                                sbHeaderSeps.Append(":")
                                sbTableSeps.Append(":")
                            Case "C"
                                sbHeaderSeps.Append(":")
                                sbTableSeps.Append(":")
                                For intRow = 1 To intLineLength - 2
                                    sbHeaderSeps.Append("=")
                                    sbTableSeps.Append("-")
                                Next
                                sbHeaderSeps.Append(":")
                                sbTableSeps.Append(":")
                        End Select
                        sbHeaderSeps.Append("+")
                        sbTableSeps.Append("+")
                        sbLine.Append("|")
                    Next

                    If intRows >= 0 Then
                        ' Each data row may take several physical lines when cells contain line
                        ' breaks (see MDTableLine), and it is followed by its own row rule.
                        For intRow = 0 To intRows
                            lstCells.Clear()
                            For intCol = 0 To intColumns
                                lstCells.Add(MDTableCell(csv2.GetCell(intRow, intCol), intCol))
                            Next
                            sbHeaderNames.Append(MDTableLine(lstCells))
                            sbHeaderNames.AppendLine(sbTableSeps.ToString)
                        Next

                    Else
                        ' With only a header line, the column names are written as the single body
                        ' row, without camel-case conversion or the "=" header rule.
                        lstCells.Clear()
                        For intCol = 0 To intColumns
                            lstCells.Add(MDTableCell(csv2.GetColumnName(intCol), intCol))
                        Next
                        sbHeaderNames.Append(MDTableLine(lstCells))
                    End If

                    Dim strTempResult As New Text.StringBuilder

                    ' Lines of two spaces before and after keep the table apart from the
                    ' surrounding text when the Markdown is rendered.
                    strTempResult.AppendLine("  ")
                    If intRows = -1 Then
                        strTempResult.AppendLine(sbTableSeps.ToString)
                        strTempResult.Append(sbHeaderNames.ToString)
                        strTempResult.Append(sbTableSeps.ToString)
                    Else
                        ' Normal layout: top rule, then the header row and "=" rule unless
                        ' NoHeaders is set, then the body rows, each already ending in its own
                        ' rule.
                        strTempResult.AppendLine(sbTableSeps.ToString)
                        If Not NoHeaders Then
                            strTempResult.AppendLine(sbLine.ToString)
                            strTempResult.AppendLine(sbHeaderSeps.ToString)
                        End If
                        strTempResult.Append(sbHeaderNames.ToString)
                    End If
                    strTempResult.AppendLine("  ")
                    CSVColumnLengths = Nothing
                    If Not blnCSV Then Return strTempResult.ToString
                    ' Places the finished table where the %%CSV%% marker sits, between the text
                    ' lines collected before and after it.
                    strResult = sbPre.Replace("%%CSV%%", strTempResult.ToString).ToString

                    Return strResult
                Else
                    ' No multi-column lines were found, so only the plain text lines are returned.
                    Return sbPre.ToString
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Private CSVColumnLengths As List(Of Integer)


    ''' <summary>
    ''' Width of the longest line in a cell's text, after the same transformations MDTableCell
    ''' applies. E-mail addresses get "mailto:" prefixed, and text that is neither URL nor e-mail is
    ''' Markdown-escaped. If anything throws, the raw text length is used instead.
    ''' </summary>
    Private Function LongestLineLength(Text As String) As Integer
        Try
            Dim lstLines As List(Of String)
            lstLines = Text.StringLinesToList()
            Dim strLine As String
            Dim intLongest, intL As Integer
            For Each strLine In lstLines
                If IsValidEmail(strLine) AndAlso Not strLine.StartsWith("mailto:") Then strLine = $"mailto:{strLine}"
                If Not strLine.IsUrl And Not strLine.IsValidEmail Then strLine = strLine.EscapeMarkDown(True)
                intL = strLine.Length
                If intL > intLongest Then intLongest = intL
            Next
            Return intLongest
        Catch
            Return Text.Length
        End Try
    End Function

    ''' <summary>
    ''' Formats one Markdown table cell and pads it to its column width. JSON values become a fenced
    ''' json code block. SQL-format dates are re-rendered in the current culture, with "g" when they
    ''' have a time part and "d" at midnight. E-mail addresses get "mailto:", and other non-URL text
    ''' is escaped. Values longer than the width are left unpadded, since MDTableLine pads each line
    ''' again.
    ''' </summary>
    Private Function MDTableCell(Value As String, ColumnNumber As Integer) As String
        Try
            If String.IsNullOrEmpty(Value) Then Return Value.PadRight(CSVColumnLengths(ColumnNumber))
            If Not Value.IsJson Then
                If Value.Length > 0 AndAlso Value.IsValidDate AndAlso Value.IsDateInSQLFormat Then
                    Dim dtTemp As Date = Value.DateFromString
                    If dtTemp.Hour > 0 Or dtTemp.Minute > 0 Or dtTemp.Second > 0 Then
                        Value = dtTemp.ToString("g")
                    Else
                        Value = dtTemp.ToString("d")
                    End If
                End If
                If Value.IsValidEmail AndAlso Not Value.StartsWith("mailto:") Then Value = $"mailto:{Value}"
                If Not Value.IsUrl And Not Value.IsValidEmail Then Value = Value.EscapeMarkDown(True)
                If Value.Length < CSVColumnLengths(ColumnNumber) Then Return Value.PadRight(CSVColumnLengths(ColumnNumber))
                Return Value
            Else
                Return $"```json{vbCrLf}{Value}{vbCrLf}```{vbCrLf}"
            End If
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Lays out one table row from one value per column. Each value is split into lines, and line i
    ''' of column c goes into row i of a scratch Chilkat grid. A cell holding "x" and "y" on two
    ''' lines therefore yields two physical Markdown lines, with the other columns continuing
    ''' underneath in the second line.
    ''' </summary>
    Private Function MDTableLine(ColumnValues As List(Of String)) As String

        Try
            Dim intLine As Integer
            Dim sbTable As New Text.StringBuilder

            Dim csv2 As New Chilkat.Csv
            csv2.HasColumnNames = False
            csv2.AutoTrim = False
            Dim lstM As List(Of String)
            Dim strV As String
            For Each strV In ColumnValues
                lstM = strV.StringLinesToList
                For intCell = 0 To lstM.Count - 1
                    ' Arguments are row then column: intCell is the line within the cell and
                    ' intLine counts columns.
                    csv2.SetCell(intCell, intLine, lstM(intCell))
                Next
                intLine += 1
            Next
            For intRow = 0 To csv2.NumRows - 1
                sbTable.Append("|")
                For intColumn = 0 To csv2.NumColumns - 1
                    strV = csv2.GetCell(intRow, intColumn)
                    ' Each physical line is padded to the shared column width, so every "|" lines
                    ' up with the rules built in MarkdownFromCSV.
                    sbTable.Append($" {strV.PadRight(CSVColumnLengths(intColumn))} |")
                Next
                sbTable.AppendLine()
            Next
            Return sbTable.ToString
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Chooses a rendering for the top-level JSON. Text wrapped in the TGlobals enclose markers
    ''' goes unchanged and unencoded into one cell. An array renders each element as a nested table,
    ''' or a one-cell table for scalars. An object goes through GetObjectJson2Html, and anything
    ''' else gives a "Not Json" paragraph. Parse errors come back as a JError paragraph.
    ''' </summary>
    Private ReadOnly Property HtmlTableFromJson(Json As String, Title As String) As String
        Get
            Try
                If String.IsNullOrEmpty(Json) Then Return ""
                Dim sb As New Text.StringBuilder
                If Title.Length > 0 Then sb.AppendLine($"<h2>{Title.HTMLEncode}</h2>")
                Json = Json.Trim
                If Json.StartsWith(TGlobals.ReplaceEncloseStart) And Json.EndsWith(TGlobals.ReplaceEncloseEnd) Then
                    sb.AppendLine($"<table><tr><td>{Json}</td></tr></table>")
                ElseIf Json.StartsWith("[") Then
                    Dim jArray As JArray = JArray.Parse(Json)
                    For Each jToken In jArray
                        If jToken.Type = JTokenType.Array Then
                            sb.Append(GetArrayJson2Html(jToken))
                            sb.AppendLine("<br />")
                        ElseIf jToken.Type = JTokenType.Object Then
                            sb.Append(GetObjectJson2Html(jToken))
                            sb.AppendLine("<br />")
                        Else
                            sb.AppendLine($"<table><tr><td>{GetValue(jToken.ToString)}</td></tr></table>")
                        End If
                    Next
                ElseIf Json.IsJson Then
                    sb.Append(GetObjectJson2Html(JObject.Parse(Json)))
                Else
                    sb.Append("<p>Not Json</p>")
                End If
                Return sb.ToString
            Catch
                Return JError()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Renders an object as a two-column table of property name and value. Arrays and objects in
    ''' the value column recurse into nested tables. Single-property wrapper objects such as
    ''' {"$date": ...} or {"$oid": ...} are flattened to their inner value, and $date is first
    ''' normalised to SQL date-time text.
    ''' </summary>
    Private Function GetObjectJson2Html(jObject As JObject) As String
        Try
            Dim sb As New Text.StringBuilder
            sb.AppendLine("<table>")
            sb.AppendLine("<tbody>")
            For Each jP As JProperty In jObject.Properties
                sb.AppendLine("<tr>")
                sb.AppendLine($"<td><b>{PropertyName(jP.Name)}</b></td>")
                sb.AppendLine("<td>")
                ' Enumerating a JProperty yields its single value token, so this loop runs once
                ' per property.
                For Each jToken As JToken In jP
                    If jToken.Type = JTokenType.Array Then
                        sb.Append(GetArrayJson2Html(jToken))
                    ElseIf jToken.Type = JTokenType.Object Then
                        Dim blnSimpleObject As Boolean = False
                        Try
                            ' Flattening only applies to objects with exactly one property and one
                            ' of the listed wrapper names. Any exception during the check falls
                            ' through to the normal nested table.
                            If jToken.Children.Count = 1 Then
                                'JToken should look something like 
                                '{"$date": "2021-12-06T14:54:51.632Z"}
                                'CHILDREN (below) gets the insides without the curly
                                Dim jToken2 As JToken = jToken.Children.First
                                Dim jObj As New Chilkat.JsonObject
                                'load in to get the name of the "function"
                                If jObj.Load("{" & jToken2.ToString & "}") AndAlso jObj.Size = 1 Then
                                    Dim strName = jObj.NameAt(0)
                                    Dim strResult As String

                                    Select Case strName
                                        Case "$date"
                                            strResult = DateFromString(jObj.StringAt(0)).DateAndTimeStringSQLFormat
                                            sb.AppendLine(GetValue(strResult))
                                            blnSimpleObject = True
                                        Case "$numberDecimal", "$numberLong", "$numberInt", "$numberDouble", "$oid", "$binary", "$guid"
                                            strResult = jObj.StringAt(0)
                                            sb.AppendLine(GetValue(strResult))
                                            blnSimpleObject = True
                                    End Select
                                End If
                            End If
                        Catch
                            blnSimpleObject = False
                        End Try
                        ' General nested object: one header row of its property names and one body
                        ' row of values, with each value rendered through AppendJProperty.
                        If Not blnSimpleObject Then
                            sb.AppendLine("<table>")
                            sb.AppendLine("<thead>")
                            sb.AppendLine("<tr>")
                            Dim jObj2 As JObject = TryCast(jToken, JObject)
                            Dim lstNames As List(Of String) = jObj2.Properties.Select(Function(x) x.Name).ToList
                            For Each p As String In lstNames
                                sb.AppendLine($"<th>{PropertyName(p)}</th>")
                            Next
                            sb.AppendLine("</tr>")
                            sb.AppendLine("</thead>")
                            sb.AppendLine("<tbody>")
                            sb.AppendLine("<tr>")
                            For Each jProp As JProperty In jObj2.Properties
                                sb.AppendLine(AppendJProperty(jProp))
                            Next
                            sb.AppendLine("</tr>")
                            sb.AppendLine("</tbody>")
                            sb.AppendLine("</table>")
                        End If
                    Else
                        sb.AppendLine(GetValue(jToken.ToString))
                    End If
                Next
                sb.AppendLine("</td>")
                sb.AppendLine("</tr>")
            Next
            sb.AppendLine("</tbody>")
            sb.AppendLine("</table>")
            Return sb.ToString
        Catch
            Return JError()
        End Try
    End Function

    ''' <summary>
    ''' Renders an array as a table with one row per element. Header cells come from the first
    ''' element's property names, so columns only line up when every object element has the same
    ''' properties in the same order. If the first element is not an object, the header row stays
    ''' empty.
    ''' </summary>
    Private Function GetArrayJson2Html(jToken As JToken) As String
        Try
            Dim sb As New Text.StringBuilder
            sb.AppendLine("<table>")
            sb.AppendLine("<thead>")
            sb.AppendLine("<tr>")

            Dim jFirst As JToken = jToken.First
            If jFirst IsNot Nothing Then
                Try
                    For Each jProp As JProperty In jFirst
                        sb.AppendLine($"<th>{PropertyName(jProp.Name)}</th>")
                    Next
                Catch
                End Try
            End If
            sb.AppendLine("</tr>")
            sb.AppendLine("</thead>")
            sb.AppendLine("<tbody>")


            For Each jFile As JToken In TryCast(jToken, JArray)
                sb.AppendLine("<tr>")
                If jFile.HasValues Then
                    Try
                        ' Object elements give one cell per property. For non-object elements that
                        ' still have children, such as nested arrays, the cast to JProperty
                        ' throws, and the Catch writes each child as its own cell instead.
                        For Each jProp As JProperty In jFile
                            If jProp.HasValues Then sb.AppendLine(AppendJProperty(jProp))
                        Next
                    Catch
                        For Each jProp As JToken In jFile.Children
                            sb.AppendLine($"<td>{GetValue(jProp.ToString)}</td>")
                        Next
                    End Try
                Else
                    ' Scalar elements have no child values and become a single cell.
                    sb.AppendLine($"<td>{GetValue(jFile.ToString)}</td>")
                End If
                sb.AppendLine("</tr>")
            Next
            sb.AppendLine("</tbody>")
            sb.AppendLine("</table>")
            Return sb.ToString
        Catch
            Return JError()
        End Try
    End Function

    ''' <summary>
    ''' Wraps one property value in a td cell, choosing the renderer by token type. Arrays and
    ''' objects recurse into nested tables, Date tokens go through GetDate, and every other value
    ''' goes through GetValue.
    ''' </summary>
    Private Function AppendJProperty(J As JProperty) As String
        Try
            Select Case J.Value.Type
                Case JTokenType.Array
                    Return $"<td>{vbCrLf}{GetArrayJson2Html(J.Value)}{vbCrLf}</td>"
                Case JTokenType.Object
                    Return $"<td>{vbCrLf}{GetObjectJson2Html(J.Value)}{vbCrLf}</td>"
                Case JTokenType.Date
                    Return $"<td>{GetDate(J.Value.ToString)}</td>"
                Case Else
                    Return $"<td>{GetValue(J.Value.ToString)}</td>"
            End Select
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Header and name text for the JSON tables, HTML-encoded. It is split from camel case into
    ''' words when the current HtmlFromJson call asked for it.
    ''' </summary>
    Private Function PropertyName(Name As String) As String
        If blnConvertCamel Then
            Return CamelCaseToWords(Name).HTMLEncode
        Else
            Return Name.HTMLEncode
        End If
    End Function

    ''' <summary>
    ''' Formats a scalar for an HTML cell, checked in order. URLs become links opening in a new tab,
    ''' valid e-mail addresses become mailto links, and text longer than 9 characters that parses as
    ''' a date goes through GetDate. Everything else is just encoded, e.g. "12/6/21" at 7 characters
    ''' stays plain text. Empty text gives &amp;nbsp; so the cell still renders.
    ''' </summary>
    Private Function GetValue(Text As String) As String
        Try
            If Not String.IsNullOrEmpty(Text) Then
                If Text.IsUrl Then
                    Return $"<a href='{HttpUtility.HtmlEncode(Text)}' target='_blank'>{Text.HTMLEncode}</a>"
                ElseIf Text.Contains("@") Then
                    If Text.IsValidEmail Then
                        Return $"<a href='mailto:{HttpUtility.HtmlEncode(Text)}' target='_blank'>{Text.HTMLEncode}</a>"
                    Else
                        Return Text.HTMLEncode
                    End If
                ElseIf Text.Length > 9 AndAlso Text.IsValidDate Then
                    Return GetDate(Text)
                Else
                    Return Text.HTMLEncode
                End If
            Else
                Return "&nbsp;"
            End If
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Shows a date in the current culture: general format "G" when any hour, minute or second is
    ''' set, short date "d" at exactly midnight. If DateFromString returns the default Date value,
    ''' the original text is shown encoded instead.
    ''' </summary>
    Private Function GetDate(Text As String) As String
        Try
            If Not String.IsNullOrEmpty(Text) Then
                Dim dtTemp As Date = Text.DateFromString
                If dtTemp <> Nothing Then
                    If dtTemp.Hour > 0 Or dtTemp.Minute > 0 Or dtTemp.Second > 0 Then
                        Return dtTemp.ToString("G").HTMLEncode
                    Else
                        Return dtTemp.ToString("d").HTMLEncode
                    End If
                Else
                    Return Text.HTMLEncode
                End If
            Else
                Return "&nbsp;"
            End If
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Reads the VB Err object, which holds the exception most recently caught by the calling Catch
    ''' block, and shows its message as an encoded paragraph.
    ''' </summary>
    Private Function JError() As String
        Return $"<p>{Err.Description.HTMLEncode}</p>"
    End Function


    ''' <summary>
    ''' Re-indents HTML with two spaces per nesting level. Every line is trimmed first. A closing
    ''' tag alone on its line lowers the depth before the line is written, and an opening tag raises
    ''' it afterwards. Only lines consisting of exactly the tag count, or lines starting with it for
    ''' body, tbody, thead, table and div, so "&lt;td&gt;&lt;b&gt;Name&lt;/b&gt;&lt;/td&gt;" does
    ''' not change the depth. Depth 3 becomes "---" and then six spaces; zero or negative depth
    ''' gives no prefix.
    ''' </summary>
    Private Function Indent(HTML As String) As String
        Try
            Dim lst As List(Of String) = HTML.SplitToListCrLf(False)
            Dim str As String
            Dim sbH As New Text.StringBuilder
            Dim intC As Integer
            Dim strP As String
            For Each str In lst
                str = str.Trim
                If str.Length > 0 Then
                    If str = "</head>" Then intC -= 1
                    If str = "</div>" Then intC -= 1
                    If str = "</body>" Then intC -= 1
                    If str = "</tbody>" Then intC -= 1
                    If str = "</thead>" Then intC -= 1
                    If str = "</tr>" Then intC -= 1
                    If str = "</td>" Then intC -= 1
                    If str = "</table>" Then intC -= 1
                    If str = "</style>" Then intC -= 1
                    If intC > 0 Then
                        strP = New String("-", intC)
                        strP = strP.Replace("-", "  ")
                    Else
                        strP = ""
                    End If
                    sbH.AppendLine($"{strP}{str}")
                    If str = "<head>" Then intC += 1
                    If str = "<style>" Then intC += 1
                    If str = "<tr>" Then intC += 1
                    If str = "<td>" Then intC += 1
                    If str.StartsWith("<body") Then intC += 1
                    If str.StartsWith("<tbody") Then intC += 1
                    If str.StartsWith("<thead") Then intC += 1
                    If str.StartsWith("<table") Then intC += 1
                    If str.StartsWith("<div") Then intC += 1
                End If
            Next
            Return sbH.ToString
        Catch
            Return HTML
        End Try
    End Function
End Class
