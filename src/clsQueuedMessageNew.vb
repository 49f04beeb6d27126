' Turns a queued raw MIME message into a clsQueuedMessageDetail and normalizes its attachment and
' related-item file names. MessageDetail parses Mime with Chilkat and lets CheckMime apply the
' message source's unzip and drop rules, content-type repairs, length limits, name cleaning and
' de-duplication. When anything changed, the rebuilt MIME is written back into this object's Mime
' before it is copied to the detail. ShrinkFileName serves CheckMime, shortening names that would
' pass 256 characters once the temp folder is added.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class clsQueuedMessageNew

    Public Property SolutionId As String = ""
    Public Property MessageSourceId As String = ""
    Public Property AutomationId As String = ""
    Public Property IncomingUid As String = ""
    Public Property FolderId As String = ""
    Public Property Wait As Boolean
    Public Property Debug As Integer
    Public Property Mime As String = ""
    Public Property Size As Integer
    <JsonIgnore> Public ReadOnly Property MessageSourceAndIncomingUid As String
        Get
            ' Joins the two ids with no separator.
            Return MessageSourceId & IncomingUid
        End Get
    End Property
    ''' <summary>
    ''' It returns Nothing after logging if parsing fails.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property MessageDetail(Optional ThisMessageSource As clsMessageSource = Nothing) As clsQueuedMessageDetail
        Get
            ' Reading this property can change Mime. When the parsed message has attachments or
            ' related items and CheckMime reports a change, the rebuilt MIME replaces the stored
            ' text.
            Try
                Dim QD As New clsQueuedMessageDetail
                Dim EML As New Chilkat.Email
                EML.SetFromMimeText(Mime)
                If (EML.NumAttachments > 0 Or EML.NumRelatedItems > 0) AndAlso CheckMime(EML, ThisMessageSource) Then Mime = EML.GetMime
                QD.Mime = Mime
                QD.SolutionId = SolutionId
                QD.MessageSourceId = MessageSourceId
                QD.AutomationId = AutomationId
                QD.IncomingUid = IncomingUid
                QD.FolderId = FolderId
                QD.Subject = EML.Subject
                QD.SentFrom = EML.From
                QD.Debug = Debug
                ' A missing uid is replaced by a fresh GUID on the detail only, and this object's
                ' IncomingUid stays empty.
                If String.IsNullOrEmpty(QD.IncomingUid) Then QD.IncomingUid = GetGUID()
                Dim A As Integer
                Dim st As String = ""
                For A = 0 To EML.NumTo - 1
                    If st.Length > 0 Then st &= ","
                    st &= EML.GetTo(A)
                Next
                QD.SentTo = st
                ' X-Priority takes precedence over Importance: 1 or 2 map to H, 4 or 5 to L, and
                ' any other value to N. Without it, the first character of Importance is kept as
                ' is, so "High" gives H and "low" gives l. If neither header is present,
                ' Importance falls back to N.
                st = EML.GetHeaderField("X-Priority")
                If Not String.IsNullOrEmpty(st) Then
                    Select Case st
                        Case "1", "2"
                            QD.Importance = "H"
                        Case "4", "5"
                            QD.Importance = "L"
                        Case Else
                            QD.Importance = "N"
                    End Select
                Else
                    st = EML.GetHeaderField("Importance")
                    If Not String.IsNullOrEmpty(st) Then QD.Importance = st.Substring(0, 1)
                End If
                If QD.Importance.Length = 0 Then QD.Importance = "N"
                ' Without a Date header, or when X-TA-Scheduled is present, MessageDate keeps the
                ' UTC time set when the detail was created.
                If String.IsNullOrEmpty(EML.GetHeaderField("X-TA-Scheduled")) AndAlso Not String.IsNullOrEmpty(EML.GetHeaderField("Date")) Then
                    'scheduled date may have been copied from source... will cause message to be ignored
                    QD.MessageDate = EML.EmailDate
                End If
                QD.MessageSize = EML.Size
                If EML.NumAttachments > 0 Then
                    QD.Attachments = True
                    Dim B As Integer
                    Dim AttachmentNames As String = ""
                    For B = 0 To EML.NumAttachments - 1
                        AttachmentNames = AttachmentNames.AppendCommaSeparated(EML.GetAttachmentFilename(B))
                    Next
                    QD.AttachmentNames = AttachmentNames
                End If
                If EML.NumRelatedItems > 0 Then
                    QD.RelatedItems = True
                End If
                ' Subject plus the plain-text body is collected only when the source belongs to a
                ' solution with AddKeywords enabled.
                If ThisMessageSource IsNot Nothing AndAlso ThisMessageSource.Solution IsNot Nothing AndAlso ThisMessageSource.Solution.AddKeywords Then
                    QD.BodyForKeywords = $"{QD.Subject} {PlainTextBodyFromEML(EML)}"
                End If
                EML = Nothing
                Return QD
            Catch
                SystemError("clsMessageNew.MessageDetail", "")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns True when any step altered the message, which tells the caller to regenerate the
    ''' MIME. The steps run in order: unzip, drop attachments, FixRelated fixups, PDF content-type
    ''' repair, then shortening, cleaning and de-duplicating names. Any exception is logged and
    ''' reported as no change.
    ''' </summary>
    Public Function CheckMime(EML As Chilkat.Email, ThisMessageSource As clsMessageSource, Optional ForOutlookMsg As Boolean = False) As Boolean
        Try
            Dim A, B As Integer
            Dim Name, Name1 As String, NeedsUpdate, AllowUnzip As Boolean, ct As String
            ' Reserves room for the temp folder plus 52 characters. With a 48-character TempPath,
            ' TmpSize is 100, so names of 156 or more characters are shortened. For Outlook
            ' messages no room is reserved, and only names of 256 or more characters are touched.
            Dim TmpSize As Integer = TGlobals.LocalSettings.TempPath.Length + 52
            If ForOutlookMsg Then TmpSize = 0
            With EML
                If ThisMessageSource IsNot Nothing Then
                    If ThisMessageSource.UnzipAttachments Then
                        'unzip zips here
                        For A = 0 To .NumAttachments - 1
                            Name = .GetAttachmentFilename(A)
                            If Not String.IsNullOrEmpty(Name) Then
                                If FileNameExtension(Name) = "zip" Then
                                    AllowUnzip = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' UnzipAttachments runs whenever the source asks for it, but NeedsUpdate
                        ' is set only if an attachment with a zip extension was seen.
                        If .UnzipAttachments() And AllowUnzip Then NeedsUpdate = True
                    End If
                    ' Attachments are dropped only when the source does not also want text
                    ' attachments appended to the body.
                    If ThisMessageSource.DropAttachments And Not ThisMessageSource.AppendTextAttachmentsToBody Then .DropAttachments() : NeedsUpdate = True
                End If
                If .NumAttachments > 0 Or .NumRelatedItems > 0 Then NeedsUpdate = .ApplyFixups("FixRelated") OrElse NeedsUpdate
                For A = 0 To .NumAttachments - 1
                    Name = BlankStringIfNull(.GetAttachmentFilename(A))
                    ct = BlankStringIfNull(.GetAttachmentContentType(A))
                    ' An attachment whose content type is judged wrong for a PDF is added again as
                    ' application/pdf and the original is removed. Stepping A back rechecks the
                    ' index the removal shifted into.
                    If ct.ContentTypeBadPDF(Name) Then
                        .AddDataAttachment2(Name, .GetAttachmentData(A), "application/pdf")
                        .DropSingleAttachment(A)
                        A -= 1
                        NeedsUpdate = True
                    End If
                Next
                If .NumAttachments > 0 Then
                    For A = 0 To .NumAttachments - 1
                        Name = .GetAttachmentFilename(A)
                        If Not String.IsNullOrEmpty(Name) Then
                            If Name.Length + TmpSize >= 256 Then
                                Name = ShrinkFileName(Name, TmpSize, A)
                                .SetAttachmentFilename(A, Name)
                                NeedsUpdate = True
                            End If
                        End If
                    Next
                End If
                If .NumRelatedItems > 0 Then
                    For A = 0 To .NumRelatedItems - 1
                        Name = .GetRelatedFilename(A)
                        If Not String.IsNullOrEmpty(Name) Then
                            If Name.Length + TmpSize >= 256 Then
                                Name = ShrinkFileName(Name, TmpSize, A)
                                .SetRelatedFilename(A, Name)
                                NeedsUpdate = True
                            End If
                        End If
                    Next
                End If
                For A = 0 To .NumAttachments - 1
                    Name = BlankStringIfNull(.GetAttachmentFilename(A)).PrepareFileName("_", False, False)
                    ct = BlankStringIfNull(.GetAttachmentContentType(A))
                    ' Names are cleaned with underscores as replacements. An empty result becomes
                    ' "attachment" plus the index plus the extension for its content type.
                    If Name.Length = 0 Then Name = $"attachment{A}{ct.FileExtensionForContentType}"
                    If Name <> BlankStringIfNull(.GetAttachmentFilename(A)) Then
                        .SetAttachmentFilename(A, Name)
                        NeedsUpdate = True
                    End If
                    ' Every other attachment that shares the cleaned name gets its own index
                    ' inserted before the extension, so a second report.pdf at index 2 becomes
                    ' report2.pdf.
                    For B = 0 To .NumAttachments - 1
                        If B <> A Then
                            Name1 = .GetAttachmentFilename(B)
                            If Name1 = Name Then
                                .SetAttachmentFilename(B, $"{Name1.FileNameWithoutExtension}{B}.{Name1.FileNameExtension}")
                                NeedsUpdate = True
                            End If
                        End If
                    Next
                Next
                ' Related items get the same cleaning and de-duplication, falling back to
                ' "relateditem" plus the index.
                For A = 0 To .NumRelatedItems - 1
                    Name = BlankStringIfNull(.GetRelatedFilename(A)).PrepareFileName("_", False, False)
                    ct = BlankStringIfNull(.GetRelatedContentType(A))
                    If Name.Length = 0 Then Name = $"relateditem{A}{ct.FileExtensionForContentType}"
                    If Name <> BlankStringIfNull(.GetRelatedFilename(A)) Then
                        .SetRelatedFilename(A, Name)
                        NeedsUpdate = True
                    End If
                    For B = 0 To .NumRelatedItems - 1
                        If B <> A Then
                            Name1 = .GetRelatedFilename(B)
                            If Name1 = Name Then
                                .SetRelatedFilename(B, $"{Name1.FileNameWithoutExtension}{B}.{Name1.FileNameExtension}")
                                NeedsUpdate = True
                            End If
                        End If
                    Next
                Next
            End With
            Return NeedsUpdate
        Catch
            SystemError("clsQueuedMessageNew.CheckMime", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Leaves room for TempPathLength, the extension and a suffix of an underscore and Number plus
    ''' one. Example: TempPathLength 100, a 200-character name ending in .pdf and Number 0 give 256
    ''' - 100 - 4 - 2 = 150 characters of base name, which is trimmed and followed by _1.pdf.
    ''' </summary>
    Private Function ShrinkFileName(FileName As String, TempPathLength As Integer, Number As Integer) As String
        Try
            Dim FullMax As Integer = 256 - TempPathLength
            Dim Ext As String = FileName.FileNameExtensionWithDot
            Dim ExtraForNumber As String = $"_{Number + 1}"
            FullMax -= (Ext.Length + ExtraForNumber.Length)
            FileName = FileName.FileNameWithoutExtension
            FileName = FileName.Truncate(FullMax)
            Return $"{FileName.Trim}{ExtraForNumber}{Ext}"
        Catch
            Return FileName
        End Try
    End Function
    Public Overrides Function ToString() As String
        ' Mime is included in the JSON, while the JsonIgnore members MessageDetail and
        ' MessageSourceAndIncomingUid are left out.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
