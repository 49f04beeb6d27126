''' <summary>
''' Settings for an action that assigns Value to a variable called Name, optionally passing it
''' through one of the numbered operations that OperationDesc lists. ActionDescription builds a
''' coloured one-line summary in a fixed order: an optional Global tag, the name and an equals sign,
''' the operation's label with its category prefix cut off, the value (in brackets when an operation
''' is chosen), then the Append and Persist tags. OperationDesc is the class's default property, so
''' an instance can be indexed by operation number, and OperationTypesMax gives the highest number
''' it names. Properties computed in code are kept out of JSON and LiteDB storage, and ToString
''' serializes the rest.
''' </summary>
Public Class clsActionSet
    Public Property _id As String
    Public Property ClassName As String = "Set"
    Public Property ClassDesc As String = "Set Variable"
    ''' <summary>
    ''' ClassGroup is marked to be skipped by both Newtonsoft.Json and LiteDB, so every instance
    ''' keeps this default instead of taking a stored value.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public Property ClassGroup As String = "Common"
    Public Property Name As String = ""
    Public Property Value As String = ""
    ''' <summary>
    ''' Operation selects an entry of OperationDesc, and 0 means a plain assignment. Only values
    ''' above 0 change the summary, by adding the operation label and putting brackets around the
    ''' value.
    ''' </summary>
    Public Property Operation As Integer
    ''' <summary>
    ''' Within this class, Append, Persist and IsGlobal only add tags to the summary. IsGlobal adds
    ''' a Global prefix, and Append and Persist add bracketed suffixes after the value.
    ''' </summary>
    Public Property Append As Boolean
    Public Property Persist As Boolean
    Public Property IsGlobal As Boolean
    ''' <summary>
    ''' Names for the Operation numbers that templates set; each value is its OperationDesc case.
    ''' RemoveBotSignature and RemoveUrlParameters have no OperationDesc case yet, so they show
    ''' no operation text.
    ''' </summary>
    Public Enum SetActionOperationType
        ''' <summary>
        ''' Assign, DefineMultiLine and GroupReplace all share 0, so converting 0 back to this enum
        ''' cannot tell them apart; in the summary all three mean no operation.
        ''' </summary>
        Assign = 0
        DefineMultiLine = 0
        GroupReplace = 0
        LowerCase = 8
        TrimSpaces = 9
        ConvertToPlainText = 14
        FileSanitize = 31
        FileExtension = 62
        RemoveBotSignature = 109
        RemoveUrlParameters = 110
    End Enum
    ''' <summary>
    ''' Each new instance takes a fresh key from TGlobals.UniqueKey as its _id.
    ''' </summary>
    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public ReadOnly Property ActionDescription As String
        Get
            ' The Global tag appears only when IsGlobal is set, but IIf evaluates the
            ' MarkUpUnQuoted call either way before choosing. The name uses the AssignToColor
            ' colour with a last argument of True, unlike the plain equals sign that follows it.
            ActionDescription = IIf(IsGlobal, TGlobals.MarkUpUnQuoted("Global", TGlobals.Theme.SyntaxColor.Description, False), "") & TGlobals.MarkUp(Name, TGlobals.Theme.SyntaxColor.AssignToColor, True) & TGlobals.MarkUp("=", "", False)

            ' Zero and negative numbers skip the label entirely. Every positive number asks
            ' OperationDesc for its text, and a number that OperationDesc does not name gives an
            ' empty string.
            If Operation > 0 Then
                Dim str As String = OperationDesc(Operation)
                ' The category before the colon is dropped. For Operation 9, "Trim: Trim Blanks"
                ' has its colon at index 4, so Substring(5).Trim leaves "Trim Blanks". Text with
                ' no colon gives -1 and is kept whole.
                Dim ix As Integer = str.IndexOf(":")
                If ix > 0 Then
                    str = str.Substring(ix + 1).Trim
                End If
                ' MarkUpUnQuoted is used for the label and the Global tag, while the name, value
                ' and flags go through MarkUp.
                ActionDescription += TGlobals.MarkUpUnQuoted(str, "", True)
            End If

            ' An empty Value writes nothing here; the only exception is the empty brackets added
            ' below when an operation is chosen.
            If Value.Length > 0 Then
                Dim quoteit As Boolean = True
                ' Values that IsJson accepts, and values wrapped in angle brackets such as
                ' "<tag>", are shown as they stand. Any other value goes through
                ' EncloseInQuotesIfNotVar.
                If Value.IsJson Then
                    quoteit = False
                Else
                    ' And, unlike AndAlso, runs both checks. Value is non-empty at this point, so
                    ' neither call receives an empty string.
                    If Value.StartsWith("<") And Value.EndsWith(">") Then
                        quoteit = False
                    End If
                End If
                ' With an operation, the value is wrapped in brackets as its argument; for
                ' example, Operation 9 shows the value inside ( and ) after "Trim Blanks". With
                ' Operation 0 the value appears bare. IIf evaluates all its branches, so
                ' EncloseInQuotesIfNotVar runs even when its result is discarded.
                ActionDescription += TGlobals.MarkUp(IIf(Operation > 0, "(", "") &
                                              IIf(quoteit, Value.EncloseInQuotesIfNotVar(), Value) &
                                              IIf(Operation > 0, ")", ""), TGlobals.Theme.SyntaxColor.IfVar, True)
            ElseIf Operation > 0 Then
                ' An operation with no value still shows empty brackets, so the summary reads like
                ' a call with no argument, for example "Trim Blanks" followed by "()".
                ActionDescription += TGlobals.MarkUp("()", "", False)
            End If
            ' Append and Persist are checked separately, so both tags can appear, with Append
            ' first.
            If Append = True Then
                ActionDescription += TGlobals.MarkUp("(Append)", TGlobals.Theme.SyntaxColor.Param2, False)
            End If
            If Persist = True Then
                ActionDescription += TGlobals.MarkUp("(Persist)", TGlobals.Theme.SyntaxColor.Param2, False)
            End If
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public ReadOnly Property OperationTypesMax As Integer
        Get
            ' 108 matches the last numbered case in OperationDesc. The enum's 109 and 110 lie
            ' above it.
            Return 108
        End Get
    End Property

    ''' <summary>
    ''' Default makes this property the class's indexer, so settings(14) and
    ''' settings.OperationDesc(14) both return "Convert: Convert HTML To Plain Text". Every label
    ''' from 0 to 108 has the form "Category: Name", and ActionDescription cuts the category off at
    ''' the colon.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Default Public ReadOnly Property OperationDesc(ByVal OperationNumber As Integer) As String
        Get
            ' The numbers run from 0 to 108 with no gaps, so every value in that range has a
            ' label.
            Select Case OperationNumber
                Case 0
                    ' ActionDescription never asks for this label, because it only looks up
                    ' positive numbers.
                    Return "No Operation: Just Assign"
                Case 1
                    Return "Numeric: Increment"
                Case 2
                    Return "Numeric: Decrement"
                Case 3
                    Return "Numeric: Add To"
                Case 4
                    Return "Numeric: Subtract From"
                Case 5
                    Return "Date: Add Days To"
                Case 6
                    Return "Date: Subtract Days From"
                Case 7
                    Return "Change Case: To Upper Case"
                Case 8
                    Return "Change Case: To Lower Case"
                Case 9
                    Return "Trim: Trim Blanks"
                Case 10
                    Return "Trim: Trim All Whitespace"
                Case 11
                    Return "Trim: Trim First And Last Characters"
                Case 12
                    Return "String: Add Space Character To End"
                Case 13
                    Return "Change Case: To Word Capitalized"
                Case 14
                    Return "Convert: Convert HTML To Plain Text"
                Case 15
                    Return "Convert: Convert HTML To XML"
                Case 16
                    Return "Extract: Extract First Line"
                Case 17
                    Return "Extract: Extract First Email Address Only"
                Case 18
                    Return "Extract: Extract All Email Addresses"
                Case 19
                    Return "Extract: Extract First URL"
                Case 20
                    Return "Extract: Extract All URLs"
                Case 21
                    Return "Transform: Encrypt"
                Case 22
                    Return "Transform: Decrypt"
                Case 23
                    Return "Transform: URL Encode"
                Case 24
                    Return "Transform: URL Decode"
                Case 25
                    Return "Transform: Base 64 Encode"
                Case 26
                    Return "Transform: Base 64 Decode"
                Case 27
                    Return "Transform: Quoted Printable Encode"
                Case 28
                    Return "Transform: Quoted Printable Decode"
                Case 29
                    Return "Transform: Create MD5 Hash (URL Encoded)"
                Case 30
                    Return "Create: Create Global Unique Identifier (Hex)"
                Case 31
                    Return "String: Remove Invalid Filename Characters"
                Case 32
                    Return "Numeric: Get Length"
                Case 33
                    Return "Extract: Extract First Word"
                Case 34
                    Return "Transform: Create MD5 Hash (Hex Encoded)"
                Case 35
                    Return "Extract: Extract Domain From Email Address"
                Case 36
                    Return "Extract: Extract Alias From Email Address"
                Case 37
                    Return "Transform: Compress"
                Case 38
                    Return "Transform: Decompress"
                Case 39
                    Return "Convert: Convert Plain Text To HTML"
                Case 40
                    Return "Extract: Extract File Name From Path"
                Case 41
                    Return "Extract: Extract Directory Name From Path"
                Case 42
                    Return "Convert: Convert Markdown To HTML"
                Case 43
                    Return "Mask: Mask Profanities"
                Case 44
                    Return "Mask: Mask Credit Card Numbers"
                Case 45
                    Return "Extract: Extract First Sentence"
                Case 46
                    Return "String: Normalize Words"
                Case 47
                    Return "String: Prepend"
                Case 48
                    Return "Transform: SHA512 Hash (Base64 Encoded)"
                Case 49
                    Return "Transform: SHA512 Hash (Url Encoded)"
                Case 50
                    Return "Extract: Extract Summarized Text"
                Case 51
                    Return "Numeric: Get Word Count"
                Case 52
                    Return "Extract: Extract Keywords"
                Case 53
                    Return "String: Normalize Line Endings (LF Only)"
                Case 54
                    Return "String: Normalize Line Endings (Cr+Lf)"
                Case 55
                    Return "Extract: Extract Concepts"
                Case 56
                    Return "Transform: SHA256 Hash (Base64 Encoded)"
                Case 57
                    Return "Transform: SHA256 Hash (Url Encoded)"
                Case 58
                    Return "Create: Create Object Id"
                Case 59
                    Return "Create: Create Global Unique Identifier (Decimal)"
                Case 60
                    Return "Trim: Trim First Character"
                Case 61
                    Return "Trim: Trim Last Character"
                Case 62
                    Return "Extract: Extract File Extension"
                Case 63
                    Return "Extract: Extract File Name Without Extension"
                Case 64
                    Return "String: Sort Lines Ascending"
                Case 65
                    Return "String: Sort Lines Descending"
                Case 66
                    Return "Convert: Convert HTML CSS To InLine Styles"
                Case 67
                    Return "Convert: Convert JSON To HTML"
                Case 68
                    Return "Convert: Convert HTML To JSON"
                Case 69
                    Return "Convert: Convert CSV To HTML Table"
                Case 70
                    Return "Convert: Reformat JSON"
                Case 71
                    Return "Convert: Convert CSV To JSON Array"
                Case 72
                    Return "Convert: Convert JSON To CSV"
                Case 73
                    Return "String: Dedup Lines"
                Case 74
                    Return "Numeric: Get Lines Count"
                Case 75
                    Return "Convert: Convert CSV To Markdown Table"
                Case 76
                    Return "String: Normalize Whitespace"
                Case 77
                    Return "Convert: Convert XML To JSON"
                Case 78
                    Return "Trim: Trim"
                Case 79
                    Return "Trim: Trim Blank Lines (All)"
                Case 80
                    Return "Trim: Trim Blank Lines (Repeating Only)"
                Case 81
                    Return "Date: Day Number Only"
                Case 82
                    Return "Date: Month Number Only"
                Case 83
                    Return "Date: Month Name Only"
                Case 84
                    Return "Date: Year Number Only"
                Case 85
                    Return "Date: Time Only"
                Case 86
                    Return "Date: Hours Only"
                Case 87
                    Return "Date: Minutes Only"
                Case 88
                    Return "Date: Seconds Only"
                Case 89
                    Return "Date: Week Number Only"
                Case 90
                    Return "Extract: Extract Header Value"
                Case 91
                    Return "Date: Day Of Week Number Only"
                Case 92
                    Return "Date: Day Of Week Name Only"
                Case 93
                    Return "Transform: JSON Escape"
                Case 94
                    Return "String: Remove All Whitespace"
                Case 95
                    Return "Transform: SQL Escape"
                Case 96
                    Return "Transform: Hex Encode"
                Case 97
                    Return "Transform: Hex Decode"
                Case 98
                    Return "Numeric: Hex Convert Decimal To Hex"
                Case 99
                    Return "Numeric: Hex Convert Hex To Decimal"
                Case 100
                    Return "Transform: HTML Entity Encode"
                Case 101
                    Return "Transform: HTML Entity Decode"
                Case 102
                    Return "Extract: Extract Last Word"
                Case 103
                    Return "Extract: Extract Name From Email Address"
                Case 104
                    Return "Convert: Convert JSON To XML"
                Case 105
                    Return "Extract: Extract First Phone Number"
                Case 106
                    Return "Convert: Convert HTML To Markdown"
                Case 107
                    Return "Numeric: Get Numeric Value"
                Case 108
                    Return "Transform: JSON Unescape"
                ' Negative numbers and anything above 108 return an empty string. For positive
                ' operations, ActionDescription still passes that empty string to MarkUpUnQuoted.
                Case Else
                    Return ""
            End Select
        End Get
    End Property


    Public Overrides Function ToString() As String
        ' The JSON is built with TGlobals.JsonSettings. Properties marked JsonIgnore, such as
        ' ActionDescription and OperationDesc, are left out.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function


End Class
