' Holds the criteria, outcome and result items of a message-store search and turns those items
' into Markdown, JSON, CSV or HTML text. A caller fills the criteria, checks them with
' HasSearchCriteria and ValidSearchCriteria, and sets Success, ErrorMessage and Items once the
' search has run. The default indexed SearchData property writes any header for the chosen format,
' then calls AppendJson or AppendMessage for each item, then writes any closing tags. Each item's
' view link comes from ViewURL, which uses a local or a pass-through base URL; each base URL is
' built once and cached in a private field. The computed properties are marked JsonIgnore, so
' ToStringAsciiEncoded serialises only the stored criteria, status and items.
Imports System.Text
Imports Chilkat
Imports Newtonsoft.Json
Imports ThinkAutomationCoreClasses

Public Class clsServerMessageStoreSearchQuery

    Public Property SolutionId As String = ""
    Public Property MessageSourceId As String = ""
    ''' <summary>
    ''' A date left at its default value (Nothing, which is 1 January 0001 00:00) counts as unset in
    ''' every date check in this class.
    ''' </summary>
    Public Property FromDate As Date
    Public Property ToDate As Date
    Public Property SearchText As String = ""
    Public Property SearchSubject As String = ""
    Public Property SearchFromAddress As String = ""
    Public Property SearchToAddress As String = ""
    Public Property SearchTextReturnValue As String = ""
    ''' <summary>
    ''' The only criterion that HasSearchCriteria counts but CriterialDescription and
    ''' ValidSearchCriteria ignore.
    ''' </summary>
    Public Property SearchMessageIdsIn As String = ""
    Public Property LocalLinks As Boolean
    Public Property Distinct As Boolean
    Public Property IncludeDigest As Boolean
    Public Property MaxMessages As Integer = 100
    Public Property MaxAgeDays As Integer = 30
    ''' <summary>
    ''' When Success is False, SearchData returns ErrorMessage in place of any formatted output,
    ''' whatever the format asked for.
    ''' </summary>
    Public Property Success As Boolean = True
    Public Property ErrorMessage As String = ""
    ''' <summary>
    ''' May be Nothing; ItemsCount and SearchData both treat Nothing the same as an empty list.
    ''' </summary>
    Public Property Items As List(Of clsServerMessageStoreSearchItem)

    <JsonIgnoreAttribute()>
    Public ReadOnly Property ItemsCount As Integer
        Get
            If Items IsNot Nothing Then
                Return Items.Count
            Else
                Return 0
            End If
        End Get
    End Property

    <JsonIgnoreAttribute()>
    Public ReadOnly Property CriterialDescription As String
        Get
            Try
                ' Builds a readable summary that joins each non-empty text criterion with " AND ".
                ' For example, SearchText "invoice" and SearchSubject "due" give "All Containing
                ' invoice AND Subject Containing due".
                Dim A As New Text.StringBuilder

                If Not String.IsNullOrEmpty(SearchText) Then A.Append(String.Format("All Containing {0}", SearchText))

                If Not String.IsNullOrEmpty(SearchSubject) Then
                    If A.Length > 0 Then A.Append(" AND ")
                    A.Append(String.Format("Subject Containing {0}", SearchSubject))

                End If

                If Not String.IsNullOrEmpty(SearchFromAddress) Then
                    If A.Length > 0 Then A.Append(" AND ")
                    A.Append(String.Format("From Address Containing {0}", SearchFromAddress))

                End If

                If Not String.IsNullOrEmpty(SearchToAddress) Then
                    If A.Length > 0 Then A.Append(" AND ")
                    A.Append(String.Format("To Address Containing {0}", SearchToAddress))

                End If

                If Not String.IsNullOrEmpty(SearchTextReturnValue) Then
                    If A.Length > 0 Then A.Append(" AND ")
                    A.Append(String.Format("Return Value Containing {0}", SearchTextReturnValue))

                End If

                ' VB's And evaluates both sides. When both dates are set they become one "Between"
                ' clause; when only one is set it becomes a ">=" or "<=" clause; when neither is
                ' set no date clause is added.
                If FromDate <> Nothing And ToDate <> Nothing Then
                    If A.Length > 0 Then A.Append(" AND ")
                    A.Append(String.Format("Message Date Between {0} AND {1}", FromDate.DateAndTimeStringSQLFormat(), ToDate.DateAndTimeStringSQLFormat()))
                Else
                    If FromDate <> Nothing Then
                        If A.Length > 0 Then A.Append(" AND ")
                        A.Append(String.Format("Message Date >= {0}", FromDate.DateAndTimeStringSQLFormat()))
                    End If

                    If ToDate <> Nothing Then
                        If A.Length > 0 Then A.Append(" AND ")
                        A.Append(String.Format("Message Date <= {0}", ToDate.DateAndTimeStringSQLFormat()))
                    End If
                End If

                Return A.ToString

            Catch ex As Exception
                ' Any failure while building the summary gives an empty description rather than an
                ' exception.
                Return ""
            End Try
        End Get
    End Property


    <JsonIgnoreAttribute()>
    Public ReadOnly Property HasSearchCriteria As Boolean
        Get
            ' True if any of the six text criteria, including the message id list, is non-empty,
            ' or if either date is set.
            If Not String.IsNullOrEmpty(SearchText) Or Not String.IsNullOrEmpty(SearchSubject) Or Not String.IsNullOrEmpty(SearchFromAddress) Or Not String.IsNullOrEmpty(SearchToAddress) Or Not String.IsNullOrEmpty(SearchTextReturnValue) Or Not String.IsNullOrEmpty(SearchMessageIdsIn) Then
                Return True

            ElseIf FromDate <> Nothing Or ToDate <> Nothing Then
                Return True

            Else
                Return False

            End If

        End Get
    End Property

    <JsonIgnoreAttribute()>
    Public ReadOnly Property HasSearchCriteriaNotIds As Boolean
        Get
            ' Checks only the five free-text criteria. Unlike HasSearchCriteria, it ignores both
            ' the message id list and both dates.
            If Not String.IsNullOrEmpty(SearchText) Or Not String.IsNullOrEmpty(SearchSubject) Or Not String.IsNullOrEmpty(SearchFromAddress) Or Not String.IsNullOrEmpty(SearchToAddress) Or Not String.IsNullOrEmpty(SearchTextReturnValue) Then
                Return True

            Else
                Return False

            End If

        End Get
    End Property


    <JsonIgnoreAttribute()>
    Public ReadOnly Property ValidSearchCriteria As Boolean
        Get
            ' Each of the five free-text criteria is limited to 250 characters. For example, a
            ' 251-character SearchSubject alone makes the criteria invalid.
            If SearchText.Length > 250 Or SearchSubject.Length > 250 Or SearchToAddress.Length > 250 Or SearchFromAddress.Length > 250 Or SearchTextReturnValue.Length > 250 Then
                Return False

            ElseIf SearchText.ContainsCaseInsensitive("<script") Or
                   SearchSubject.ContainsCaseInsensitive("<script") Or
                   SearchFromAddress.ContainsCaseInsensitive("<script") Or
                   SearchToAddress.ContainsCaseInsensitive("<script") Or
                   SearchTextReturnValue.ContainsCaseInsensitive("<script") Then
                Return False

            Else
                Return True

            End If

        End Get
    End Property

    ''' <summary>
    ''' This is the class's default property, so callers can write query(1) for JSON output. The
    ''' early exits come first: a failed search gives ErrorMessage, and a missing or empty item list
    ''' gives "".
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Default Public ReadOnly Property SearchData(ReturnAs As Integer) As String
        Get
            Try
                If Not Success Then Return ErrorMessage
                If Items Is Nothing Then Return ""
                If Items.Count = 0 Then Return ""


                Dim I As clsServerMessageStoreSearchItem
                Dim A As Chilkat.JsonArray = Nothing
                Dim B As New System.Text.StringBuilder

                '0=MD, 1=JSON, 2=CSV, 3=HTML single line, 4=with-in bootstrap container
                Select Case ReturnAs
                    Case 1
                        A = New Chilkat.JsonArray

                    Case 2
                        ' Gives 10 column names, or 11 with Digest, in the same order as the cells
                        ' set for each row in AppendMessage case 2.
                        B.AppendLine(String.Format("Id,From,To,Dated,Importance,Subject,Size,Attachments,ReturnValue,Url{0}", IIf(IncludeDigest, ",Digest", "")))

                    Case 3
                        B.AppendLine("<table id=""taMessages"">")
                        B.AppendLine("  <thead>")
                        B.AppendLine("    <tr>")
                        B.AppendLine("      <th id=""taMC1"">View</th>")
                        B.AppendLine("      <th id=""taMC2"">&#x1f4ce;</th>")
                        B.AppendLine("      <th id=""taMC3"">From</th>")
                        B.AppendLine("      <th id=""taMC4"">To</th>")
                        B.AppendLine("      <th id=""taMC5"">Date</th>")
                        B.AppendLine("      <th id=""taMC6"">&#x2757;</th>")
                        B.AppendLine("      <th id=""taMC7"">Size</th>")
                        B.AppendLine("      <th id=""taMC8"">Subject</th>")
                        B.AppendLine("    </tr>")
                        B.AppendLine("  </thead>")
                        B.AppendLine("  <tbody>")

                    Case 4

                        ' Opens the same eight columns as case 3, but inside a Bootstrap
                        ' container, with alignment classes on the header cells.
                        B.AppendLine("<div id=""ta_Messagescontainer"" class=""container-fluid fs-6 table-responsive p-0 m-0"">")
                        B.AppendLine("  <table id=""taMessages"" class=""table table-sm table-hover small bg-white text-dark pt-3 pb-3"">")
                        B.AppendLine("    <thead>")
                        B.AppendLine("      <tr>")
                        B.AppendLine("        <th id=""taMC1"">View</th>")
                        B.AppendLine("        <th id=""taMC2""><div class=""text-center"">&#x1f4ce;</div></th>")
                        B.AppendLine("        <th id=""taMC3"">From</th>")
                        B.AppendLine("        <th id=""taMC4"">To</th>")
                        B.AppendLine("        <th id=""taMC5""><div class=""text-center"">Date</div></th>")
                        B.AppendLine("        <th id=""taMC6""><div class=""text-center"">&#x2757;</div></th>")
                        B.AppendLine("        <th id=""taMC7""><div class=""text-end"">Size</div></th>")
                        B.AppendLine("        <th id=""taMC8"">Subject</th>")
                        B.AppendLine("      </tr>")
                        B.AppendLine("    </thead>")
                        B.AppendLine("    <tbody>")

                End Select

                ' JSON items are added to the shared array. Every other format appends the text
                ' that AppendMessage returns for each item.
                For Each I In Items
                    If ReturnAs = 1 Then
                        AppendJson(A, I)
                    Else
                        B.Append(AppendMessage(ReturnAs, I))
                    End If
                Next

                Select Case ReturnAs
                    Case 1
                        ' Returns "" when no item was added, for example when AppendJson failed
                        ' for every item, so callers never get an empty array "[]".
                        If A.Size > 0 Then Return A.Emit Else Return ""

                    Case 3
                        B.AppendLine("  </tbody>")
                        B.AppendLine("</table>")

                    Case 4
                        B.AppendLine("    </tbody>")
                        B.AppendLine("  </table>")
                        B.AppendLine("</div>")

                End Select

                ' Markdown and CSV need no closing text, so the builder is returned as it stands.
                Return B.ToString

            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Adds one JSON object per item with fixed keys in a fixed order; "digest" is added only when
    ''' IncludeDigest is set. If any step throws, the object is not added and that item is silently
    ''' left out of the array.
    ''' </summary>
    Private Sub AppendJson(ByVal A As Chilkat.JsonArray, ByVal Item As clsServerMessageStoreSearchItem)
        Try
            Dim B As Chilkat.JsonObject = New Chilkat.JsonObject
            B.AddStringAt(-1, "id", Item._id)
            B.AddStringAt(-1, "from", Item.FromName(SearchFromAddress))
            B.AddStringAt(-1, "to", Item.ToName(SearchToAddress))
            ' The date is converted to local time before formatting, as in the Markdown and HTML
            ' outputs but not the CSV output.
            B.AddStringAt(-1, "dated", Item.MessageDate.ToLocalTime().DateAndTimeStringJsonFormat)
            B.AddStringAt(-1, "importance", Item.Importance)
            B.AddStringAt(-1, "subject", Item.Subject)
            B.AddIntAt(-1, "size", Item.MessageSize)
            B.AddStringAt(-1, "attachments", Item.AttachmentNames)
            B.AddStringAt(-1, "returnvalue", Item.AutomationReturnValue)
            B.AddStringAt(-1, "url", ViewURL(Item._id))
            If IncludeDigest = True Then B.AddStringAt(-1, "digest", Item.Digest)

            A.AddObjectCopyAt(-1, B)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns one item's text for formats 0, 2, 3 and 4. For JSON (1), for any unknown format and
    ''' after any exception, control falls through to the final Return "".
    ''' </summary>
    Private Function AppendMessage(ByVal ReturnAs As Integer, ByVal Item As clsServerMessageStoreSearchItem) As String
        Try
            '0=MD, 1=JSON, 2=CSV, 3=HTML single line, 4=with-in bootstrap container
            Select Case ReturnAs
                Case 0
                    Dim A As New System.Text.StringBuilder

                    If Item.SentFrom.Length > 0 Then A.AppendLine(String.Format("From:         **{0}**", Item.SentFrom))
                    If Item.SentTo.Length > 0 Then A.AppendLine(String.Format("To:           **{0}**", Item.SentTo))
                    ' "g" is the general short date and short time pattern of the current culture.
                    A.AppendLine(String.Format("Dated:        **{0:g}**", Item.MessageDate.ToLocalTime))
                    ' The Importance line is written only when ImportanceCharacter is non-empty,
                    ' but the line shows Importance itself.
                    If Item.ImportanceCharacter.Length > 0 Then A.AppendLine(String.Format("Importance:   **{0}**", Item.Importance))
                    If Not String.IsNullOrEmpty(Item.Subject) Then A.AppendLine(String.Format("Subject:      **{0}**", Item.Subject))
                    A.AppendLine(String.Format("Size:         **{0}**", Item.MessageSize.FormatFileSize))
                    If Not String.IsNullOrEmpty(Item.AttachmentNames) Then A.AppendLine(String.Format("Attachments:  **{0}**", Item.AttachmentNames))
                    ' The link target is the item's view URL with "#" in front of it.
                    A.AppendLine(String.Format("Detail:       [View](#{0})", ViewURL(Item._id)))
                    If Not String.IsNullOrEmpty(Item.AutomationReturnValue) Then A.AppendLine(String.Format("Return Value: **{0}**", Item.AutomationReturnValue))
                    ' When IncludeDigest is set and the item has a digest, the digest follows
                    ' under a "Message:" heading with a blank line on each side. Every record ends
                    ' with a "---" line.
                    If IncludeDigest = True Then
                        If Not String.IsNullOrEmpty(Item.Digest) Then
                            A.AppendLine()
                            A.AppendLine("Message:")
                            A.AppendLine(Item.Digest)
                            A.AppendLine()
                        End If
                    End If

                    A.AppendLine("---")
                    Return A.ToString

                Case 2
                    ' A fresh one-row Csv is built for each item, and its text is appended after
                    ' the header that SearchData wrote. HasColumnNames is False, so only the data
                    ' row is emitted.
                    Dim A As New Chilkat.Csv()
                    A.HasColumnNames = False

                    A.SetCell(0, 0, Item._id)
                    A.SetCell(0, 1, Item.SentFrom)
                    A.SetCell(0, 2, Item.SentTo)
                    ' The CSV date is not converted to local time, and its size is the raw number
                    ' rather than the formatted size used in the other outputs.
                    A.SetCell(0, 3, Item.MessageDate.DateAndTimeStringSQLFormat)
                    A.SetCell(0, 4, Item.Importance)
                    A.SetCell(0, 5, Item.Subject)
                    A.SetCell(0, 6, Item.MessageSize.ToString)
                    A.SetCell(0, 7, Item.AttachmentNames)
                    A.SetCell(0, 8, Item.AutomationReturnValue)
                    A.SetCell(0, 9, ViewURL(Item._id))
                    If IncludeDigest = True Then A.SetCell(0, 10, Item.Digest)

                    Return A.SaveToString

                ' Writes one table row per item. Names, date, size and subject are HTML-encoded;
                ' the view link and the importance character are inserted as they are.
                Case 3
                    Dim A As New Text.StringBuilder

                    A.AppendLine("    <tr>")
                    A.AppendLine(String.Format("      <td><a href=""{0}"" target=""_blank"" rel=""nofollow"">View</a></td>", ViewURL(Item._id)))
                    A.AppendLine(String.Format("      <td>{0}</td>", IIf(Item.Attachments, "&#x1f4ce;", "")))
                    A.AppendLine(String.Format("      <td>{0}</td>", Item.FromName(SearchFromAddress).HTMLEncode))
                    A.AppendLine(String.Format("      <td>{0}</td>", Item.ToName(SearchToAddress).HTMLEncode))
                    A.AppendLine(String.Format("      <td>{0}</td>", Item.MessageDate.ToLocalTime.ToString("g").HTMLEncode))
                    A.AppendLine(String.Format("      <td>{0}</td>", Item.ImportanceCharacter))
                    A.AppendLine(String.Format("      <td>{0}</td>", Item.MessageSize.FormatFileSize.HTMLEncode))
                    A.AppendLine(String.Format("      <td>{0}</td>", Item.Subject.TrimBlanks.HTMLEncode))
                    A.AppendLine("    </tr>")
                    Return A.ToString

                Case 4
                    Dim A As New Text.StringBuilder

                    A.AppendLine("      <tr>")
                    A.AppendLine(String.Format("        <td><a class=""text-decoration-none"" href=""{0}"" target=""_blank"" rel=""nofollow"">View</a></td>", ViewURL(Item._id)))
                    ' Same columns as case 3, with Bootstrap classes added. Empty attachment and
                    ' importance cells stay empty rather than holding an empty div.
                    A.AppendLine(String.Format("        <td>{0}</td>", IIf(Item.Attachments, "<div class=""text-center"">&#x1f4ce;</div>", "")))
                    A.AppendLine(String.Format("        <td><div class=""text-nowrap"">{0}</div></td>", Item.FromName(SearchFromAddress).HTMLEncode))
                    A.AppendLine(String.Format("        <td><div class=""text-nowrap"">{0}</div></td>", Item.ToName(SearchToAddress).HTMLEncode))
                    A.AppendLine(String.Format("        <td><div class=""text-center text-nowrap"">{0}</div></td>", Item.MessageDate.ToLocalTime.ToString("g").HTMLEncode))
                    A.AppendLine(String.Format("        <td>{0}</td>", IIf(Item.ImportanceCharacter.Length > 0, String.Format("<div class=""text-center"">{0}</div>", Item.ImportanceCharacter), "")))
                    A.AppendLine(String.Format("        <td><div class=""text-end"">{0}</div></td>", Item.MessageSize.FormatFileSize.HTMLEncode))
                    ' Unlike case 3, the subject is passed through TruncateLinesWithElipses(100)
                    ' before encoding.
                    A.AppendLine(String.Format("        <td><div class=""text-nowrap"">{0}</div></td>", Item.Subject.TrimBlanks().TruncateLinesWithElipses(100).HTMLEncode))
                    A.AppendLine("      </tr>")
                    Return A.ToString

            End Select

        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Joins the cached local or pass-through base URL, chosen by LocalLinks, with the value
    ''' TGlobals.LocalSettings.ViewMessageTaId returns for the id.
    ''' </summary>
    Public ReadOnly Property ViewURL(ByVal Id As String) As String
        Get
            If LocalLinks = True Then
                Return String.Format("{0}{1}", LocalURL, TGlobals.LocalSettings.ViewMessageTaId(Id, ""))
            Else
                Return String.Format("{0}{1}", PassThruURL, TGlobals.LocalSettings.ViewMessageTaId(Id, ""))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Serialises this object with the shared JsonSettingsCompresssedEncoded settings. Properties
    ''' marked JsonIgnore are left out, so only the stored criteria, status and Items are written.
    ''' </summary>
    Public Function ToStringAsciiEncoded() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompresssedEncoded)

    End Function

    ''' <summary>
    ''' Built on first use and cached in strLocalURL for the life of this object, so later changes
    ''' to the settings do not reach an instance that has already built it.
    ''' </summary>
    <JsonIgnoreAttribute()>
    Private ReadOnly Property LocalURL As String
        Get
            If strLocalURL.Length = 0 Then
                ' LocalApiURL gets True only when the certificate description exactly equals "Self
                ' Signed"; any other description gets False.
                If TGlobals.LocalSettings.Settings.LocalAPICertDescription = "Self Signed" Then
                    strLocalURL = String.Format("{0}viewmessage?id=", TGlobals.LocalSettings.LocalApiURL(True))
                Else
                    strLocalURL = String.Format("{0}viewmessage?id=", TGlobals.LocalSettings.LocalApiURL(False))
                End If
            End If

            Return strLocalURL
        End Get
    End Property
    Private strLocalURL As String = ""
    ''' <summary>
    ''' Cached in strPassThruURL in the same way as LocalURL. An empty string means the value has
    ''' not been built yet.
    ''' </summary>
    <JsonIgnoreAttribute()>
    Private ReadOnly Property PassThruURL As String
        Get
            If strPassThruURL.Length = 0 Then
                strPassThruURL = String.Format("{0}viewmessage?id=", TGlobals.LocalSettings.WebApiPassThroughURL)
            End If

            Return strPassThruURL
        End Get
    End Property
    Private strPassThruURL As String = ""

    Private CKHash As Chilkat.Crypt2

End Class
