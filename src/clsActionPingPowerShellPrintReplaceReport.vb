' Defines five action types: Ping, PowerShell, Print, Replace and Report. Each constructor sets a
' fixed ClassName, ClassDesc and ClassGroup and a fresh unique key. Settings are held as plain
' properties, and ActionDescription builds a markup summary from them with the shared MarkUp and
' MarkUpAssignTo helpers. ClassGroup and ActionDescription are excluded from JSON and LiteDB
' storage, and ToString serializes the whole object with the shared JSON settings. clsAction reads
' ClassDesc, ClassGroup and ActionDescription by name through reflection, and overwrites ClassName
' and _id when the object is attached.
Imports LiteDB
Imports Newtonsoft.Json
''' <summary>
''' Settings for a ping. Address and Timeout are held as text.
''' </summary>
Public Class clsActionPing
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String
    Public Property Address As String = ""
    Public Property Timeout As String = ""
    Public Property AssignTimeTo As String = ""
    Public Property AssignHostTo As String = ""
    Public Sub New()
        ClassName = "Ping"
        ClassDesc = "Ping"
        ClassGroup = "Network"
        _id = UniqueKey
    End Sub
    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Errors are skipped, so if building the markup throws, ret is returned without a
            ' value.
            On Error Resume Next
            ' Only the address and the response-time assignment are summarised. Timeout and
            ' AssignHostTo are not shown.
            Dim ret = MarkUp(Address, Theme.SyntaxColor.Param1, False) & MarkUpAssignTo(AssignTimeTo, "Assign Response Time To")
            Return ret
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
''' <summary>
''' Run a PowerShell Script
''' </summary>
Public Class clsActionPowerShell
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String
    Public Property Host As String = ""
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property CommandNameOrScript As String = ""
    Public Property ScriptFile As String = ""
    Public Property ParamTable As String = ""
    Public Property AssignTo As String = ""
    Public Property ImportModules As String = ""
    ''' <summary>
    ''' Defaults to 30, and is shown in the summary only when greater than zero.
    ''' </summary>
    Public Property TimeoutSeconds As Integer = 30

    Public Sub New()
        ClassName = "PowerShell"
        ClassDesc = "Execute PowerShell"
        ClassGroup = "System"
        _id = UniqueKey
    End Sub
    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' When both command text and script file are set, both are shown one after the other.
            ' Host, user name, password, parameters and modules never appear in the summary.
            Dim ret As String = ""
            If CommandNameOrScript.Length > 0 Then
                ret = MarkUp(CommandNameOrScript, Theme.SyntaxColor.Param1, False)
            End If
            If ScriptFile.Length > 0 Then
                ret &= MarkUp(ScriptFile, Theme.SyntaxColor.Param1, False)
            End If
            If TimeoutSeconds > 0 Then
                ret &= MarkUp($"(Wait Max {TimeoutSeconds} Seconds)", Theme.SyntaxColor.Param3, False)
            End If
            ret &= MarkUpAssignTo(AssignTo, "Assign To")
            Return ret
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
Public Class clsActionPrint
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String
    Public Property PrintTheOriginalEmail As Boolean
    Public Property PrintExtractedData As Boolean
    Public Property PrintPDFAttach As Boolean
    Public Property PrintPrinterToUse As String = ""
    Public Property PrintDocuments As Boolean
    Public Property PrintFiles As String = ""

    Public Sub New()
        ClassName = "Print"
        ClassDesc = "Print"
        ClassGroup = "Documents"
        _id = UniqueKey
    End Sub
    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Each enabled print option adds its own bracketed tag in a fixed order, and the
            ' printer name follows a plain "Print To" label. With nothing selected the summary is
            ' empty.
            Dim ret As String = ""
            If Not String.IsNullOrEmpty(PrintFiles) Then
                ret &= MarkUp(PrintFiles, Theme.SyntaxColor.Param1, False)
            End If
            If PrintTheOriginalEmail = True Then
                ret &= MarkUp("(Print Incoming Message)", Theme.SyntaxColor.Param1, False)
            End If
            If PrintExtractedData = True Then
                ret &= MarkUp("(Print Extracted Fields)", Theme.SyntaxColor.Param1, False)
            End If
            If PrintPDFAttach = True Then
                ret &= MarkUp("(Print PDF Attachments)", Theme.SyntaxColor.Param1, False)
            End If
            If PrintDocuments = True Then
                ret &= MarkUp("(Print Document Attachments)", Theme.SyntaxColor.Param1, False)
            End If
            If PrintPrinterToUse.Length > 0 Then
                ret = ret & MarkUp("Print To", "", False) & MarkUp(PrintPrinterToUse, Theme.SyntaxColor.Param2, False)
            End If
            Return ret
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionReplace
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String
    Public Property Field As String = ""
    Public Property Find As String = ""
    Public Property ReplaceWith As String = ""
    ''' <summary>
    ''' All and CaseSensitive are shown as tags. Start does not appear in the summary.
    ''' </summary>
    Public Property All As Boolean
    Public Property Start As Integer
    Public Property CaseSensitive As Boolean
    Public Property AssignTo As String = ""

    Public Sub New()
        ClassName = "Replace"
        ClassDesc = "Find and Replace"
        ClassGroup = "General"
        _id = UniqueKey
    End Sub

    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Reads as "find" With "replacement" In field, followed by the optional (All) and
            ' (Case Sensitive) tags and the assignment. IIf evaluates both branches, so each
            ' MarkUp call runs even when its flag is False; ToString turns the Object result back
            ' into text.
            Return MarkUp(EncloseInQuotes(Find), Theme.SyntaxColor.Param1, False) &
                MarkUp("With", "", False) &
                MarkUp(EncloseInQuotes(ReplaceWith), Theme.SyntaxColor.Param1, False) &
                MarkUp("In", "", False) &
                MarkUp(Field, Theme.SyntaxColor.Param1, False) &
                IIf(All, MarkUp("(All)", Theme.SyntaxColor.Param2, False), "").ToString &
                IIf(CaseSensitive, MarkUp("(Case Sensitive)", Theme.SyntaxColor.Param2, False), "").ToString &
                MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
Public Class clsActionReport
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String
    Public Property Name As String = ""
    Public Property ReportXml As String = ""
    ''' <summary>
    ''' With these defaults, a new report exports a PDF to a temporary file.
    ''' </summary>
    Public Property Export As Boolean = True
    Public Property Print As Boolean
    Public Property PrinterToUse As String = ""
    Public Property ExportFormat As String = "PDF"
    Public Property ExportFileName As String = ""
    Public Property ExportFileNameMakeUnique As Boolean
    Public Property ExportFolder As String = ""
    Public Property ExportTempFile As Boolean = True
    Public Property ExportDelete As Boolean = True
    Public Property ExportAssignTo As String = ""
    Public Property PDFPassword As String = ""

    Public Sub New()
        ClassName = "Report"
        ClassDesc = "Run A Report"
        ClassGroup = "Documents"
        _id = UniqueKey
    End Sub

    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' A failing statement is skipped and building continues with the next one, so the
            ' summary may come back with parts missing.
            On Error Resume Next
            Dim ret As String = MarkUp(Name, Theme.SyntaxColor.Param1, False)
            If Export = True Then
                ret = ret & MarkUp(ExportFormat, Theme.SyntaxColor.Param2, False)
                ' For a temporary file, folder and file name are not shown. Otherwise the folder
                ' is joined to the name, with a backslash added only if missing.
                If ExportTempFile = True Then
                    ret = ret & MarkUp($"Export To Temporary File", Theme.SyntaxColor.Param2, False)
                Else
                    ret = ret & MarkUp("Export To", "", False) & MarkUp($"{ExportFolder.AppendBackSlashIfMissing}{ExportFileName}", Theme.SyntaxColor.Param2, False)
                End If
            End If
            ' The password tag does not depend on Export, but appears only when the format text is
            ' exactly "PDF". And evaluates both sides, so PDFPassword.Length is read for every
            ' format.
            If ExportFormat = "PDF" And PDFPassword.Length > 0 Then
                ret = ret & MarkUp("(Password Protected)", Theme.SyntaxColor.Param2, False)
            End If
            If Print = True Then
                ret = ret & MarkUp($"(Print)", Theme.SyntaxColor.Param3, False)
            End If
            ' The export filename assignment is shown whether or not Export is enabled.
            ret = ret & MarkUpAssignTo(ExportAssignTo, "Assign Exported Filename To")
            Return ret
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
