' Holds three independent helpers: a permission set where an administrator flag overrides every
' individual right, a list of integer extract points looked up by a lowercased, trimmed source
' name, and a row buffer for table data. The row buffer keeps one string per column definition,
' seeded from each column's default. Its indexer normalizes values by data type on write and
' reformats them on read. ColHasData decides whether RowString and RowList emit anything at all.
' Permission getters check IsAdministrator first, so the stored flags only matter for
' non-administrators.
Imports System.Collections.Generic
Imports ThinkAutomationCoreClasses
Imports System.Text
Imports System.Web
Imports Devart.Data.Universal
Imports Chilkat
Imports System.Linq
Imports System
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class clsUserRights
    Private blnSystemAdmin As Boolean
    Private blnAdmin As Boolean
    Private blnCanViewMessageStore As Boolean
    Private blnCanDeleteMessages As Boolean
    Private blnCanEditProperties As Boolean
    Private blnCanEditCustomActions As Boolean
    Private blnCanViewMessageSources As Boolean
    Private blnCanViewLogs As Boolean
    Private blnCanReprocess As Boolean
    ''' <summary>
    ''' Turns on all seven individual rights; the Administrator and SystemAdministrator setters call
    ''' it when set to True.
    ''' </summary>
    Private Sub SetAll()
        blnCanDeleteMessages = True
        blnCanEditCustomActions = True
        blnCanEditProperties = True
        blnCanViewLogs = True
        blnCanViewMessageSources = True
        blnCanViewMessageStore = True
        blnCanReprocess = True
    End Sub

    Public Property Administrator As Boolean
        Get
            Administrator = blnAdmin
        End Get
        Set(value As Boolean)
            ' Setting False only stores the flag and does not undo an earlier SetAll, so rights
            ' granted that way stay True in the fields and in serialized output.
            blnAdmin = value
            If blnAdmin = True Then
                SetAll()
            End If
        End Set

    End Property

    Public Property SystemAdministrator As Boolean
        Get
            SystemAdministrator = blnSystemAdmin
        End Get
        Set(value As Boolean)
            blnSystemAdmin = value
            If blnSystemAdmin = True Then
                SetAll()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from the two admin flags and excluded from JSON, so it is recomputed rather than
    ''' stored.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property IsAdministrator As Boolean
        Get
            If Administrator = True Or SystemAdministrator = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Each right getter below follows the same pattern: administrators always get True, everyone
    ''' else gets the stored flag, and the setter writes the flag regardless of admin status.
    ''' </summary>
    Public Property CanViewMessageSources As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanViewMessageSources
            End If
        End Get
        Set(value As Boolean)
            blnCanViewMessageSources = value
        End Set
    End Property

    Public Property CanReprocess As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanReprocess
            End If
        End Get
        Set(value As Boolean)
            blnCanReprocess = value
        End Set
    End Property

    Public Property CanViewLogs As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanViewLogs
            End If
        End Get
        Set(value As Boolean)
            blnCanViewLogs = value
        End Set
    End Property

    Public Property CanViewMessageStore As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanViewMessageStore
            End If
        End Get
        Set(value As Boolean)
            blnCanViewMessageStore = value
        End Set
    End Property

    Public Property CanDeleteMessages As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanDeleteMessages
            End If
        End Get
        Set(value As Boolean)
            blnCanDeleteMessages = value
        End Set
    End Property

    Public Property CanEditProperties As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanEditProperties
            End If
        End Get
        Set(value As Boolean)
            blnCanEditProperties = value
        End Set
    End Property

    Public Property CanEditCustomActions As Boolean
        Get
            If IsAdministrator = True Then
                Return True
            Else
                Return blnCanEditCustomActions
            End If
        End Get
        Set(value As Boolean)
            blnCanEditCustomActions = value
        End Set
    End Property

    ''' <summary>
    ''' Excluded from JSON because it is derived from other rights on every read.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property CanEditAnything As Boolean
        Get
            ' Only five rights count here; a user whose only rights are CanDeleteMessages or
            ' CanReprocess gets False.
            If CanEditProperties Or CanViewLogs Or CanEditCustomActions Or CanViewMessageStore Or CanViewMessageSources Then Return True
            Return False
        End Get
    End Property
End Class


''' <summary>
''' One pairing of a source name with its integer extract point, as stored by
''' clsFieldParsingExtractPoints.
''' </summary>
Public Class clsFieldParsingExtractPoint
    Public ExtractFrom As String
    Public ExtractPoint As Integer

End Class

Public Class clsFieldParsingExtractPoints
    Public List As New List(Of clsFieldParsingExtractPoint)

    ''' <summary>
    ''' Keys are lowercased and trimmed before comparison, so setting " Subject " to 5 stores
    ''' "subject" and reading "SUBJECT" returns 5; a missing key reads as 0, which cannot be told
    ''' apart from a stored 0.
    ''' </summary>
    Default Public Property ExtractPointForExtractFrom(ExtractFrom As String) As Integer
        Get
            ExtractFrom = ExtractFrom.ToLower.Trim
            For Each item In List
                ' Comparison is exact, so items added to List directly with uppercase or padded
                ' names are never matched by this indexer.
                If item.ExtractFrom = ExtractFrom Then
                    Return item.ExtractPoint
                End If
            Next
            Return 0
        End Get
        Set(value As Integer)
            ExtractFrom = ExtractFrom.ToLower.Trim
            Dim blnFound As Boolean = False
            Dim item As clsFieldParsingExtractPoint
            ' Updates the first matching entry in place; a new entry is appended only when no
            ' match exists, keeping one entry per normalized key when all writes go through this
            ' setter.
            For Each item In List
                If item.ExtractFrom = ExtractFrom Then
                    item.ExtractPoint = value
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                item = New clsFieldParsingExtractPoint()
                item.ExtractFrom = ExtractFrom
                item.ExtractPoint = value
                List.Add(item)
            End If
        End Set
    End Property

    Public Sub Clear()
        List.Clear()
    End Sub

End Class


''' <summary>
''' Holds one row of table data as strings, index-aligned with the column definitions passed in; the
''' definitions list is held by reference, not copied.
''' </summary>
Public Class clsTableDataColumnData
    Private ReadOnly Cols As List(Of String)
    Private ReadOnly ColumnDefinitions As List(Of clsTableDataColumn)
    ''' <summary>
    ''' The tab initializer is replaced by the constructor argument, which assigns the read-only
    ''' field before use.
    ''' </summary>
    Private ReadOnly strColDelimiter As String = vbTab
    Public Sub New(ForCols As List(Of clsTableDataColumn), ColDelimiter As String)
        Try
            strColDelimiter = ColDelimiter
            Cols = New List(Of String)
            ColumnDefinitions = ForCols
            ' Adds exactly one cell per definition so that Cols(i) always corresponds to
            ' ColumnDefinitions(i).
            For lngX As Integer = 0 To ForCols.Count - 1
                ' The test is on DefaultValue, but the stored text is DefaultValueString.
                If ColumnDefinitions(lngX).DefaultValue.Length > 0 Then
                    Cols.Add(ColumnDefinitions(lngX).DefaultValueString)
                Else
                    Cols.Add("")
                End If

            Next
        Catch
            ' On any exception the error is logged and construction continues, possibly leaving
            ' fewer cells than definitions.
            Call TGlobals.SystemError("clsTableDataColData.New", "")
        End Try
    End Sub

    Default Public Property ColString(Column As Integer) As String
        Get
            Try
                ' Re-parses the stored string through the type's conversion on every read; dates
                ' come back as "yyyy-MM-dd HH:mm:ss" and times as "HH:mm:ss". An out-of-range
                ' index lands in the Catch, which logs and returns "".
                Select Case ColumnDefinitions(Column).DataType
                    Case TableDataDataType.BooleanType
                        Return Cols(Column).BoolFromString().ToString
                    Case TableDataDataType.DateType
                        Return Cols(Column).DateFromString().ToString("yyyy-MM-dd HH:mm:ss")
                    Case TableDataDataType.TimeType
                        Return Cols(Column).DateFromString().ToString("HH:mm:ss")
                    Case TableDataDataType.DecimalType
                        Return Cols(Column).DecimalFromString().ToString
                    Case TableDataDataType.IntegerType
                        Return Cols(Column).IntFromString().ToString
                    Case Else
                        Return Cols(Column)
                End Select
            Catch
                Call TGlobals.SystemError("clsTableDataColData.ColString", "")
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                ' Null or empty input clears the cell without attempting a conversion.
                If Not String.IsNullOrEmpty(value) Then
                    Select Case ColumnDefinitions(Column).DataType
                        Case TableDataDataType.BooleanType
                            Cols(Column) = value.BoolFromString().ToString
                        Case TableDataDataType.DateType
                            Cols(Column) = value.DateFromString().ToString("yyyy-MM-dd HH:mm:ss")
                        Case TableDataDataType.TimeType
                            Cols(Column) = value.DateFromString().ToString("HH:mm:ss")
                        Case TableDataDataType.IntegerType
                            Dim intValue As Integer = value.IntFromString()
                            Cols(Column) = intValue.ToString
                        Case TableDataDataType.DecimalType
                            Dim decValue As Decimal = value.DecimalFromString()
                            Cols(Column) = decValue.ToString
                        Case Else
                            ' Untyped text has the column delimiter replaced by two spaces so a
                            ' value cannot split the row; with a tab delimiter "a<tab>b" is stored
                            ' as "a  b".
                            Cols(Column) = value.Replace(strColDelimiter, "  ")
                    End Select
                Else
                    Cols(Column) = ""
                End If
            Catch
                Call TGlobals.SystemError("clsTableDataColData.ColString.Set", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Decides per type whether a cell counts as filled: numeric zero and the default Date value
    ''' both count as empty, while Boolean and text cells only need a non-empty string.
    ''' </summary>
    Public ReadOnly Property ColHasData(Column As Integer) As Boolean
        Get
            Try
                Select Case ColumnDefinitions(Column).DataType
                    Case TableDataDataType.BooleanType
                        If Cols(Column).Length > 0 AndAlso Cols(Column).ToString.Length > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    Case TableDataDataType.DateType
                        ' For a Date, comparing with Nothing means comparing with the default
                        ' DateTime value, so only a parse yielding that value counts as empty.
                        If Cols(Column).DateFromString() <> Nothing Then
                            Return True
                        Else
                            Return False
                        End If
                    Case TableDataDataType.TimeType
                        If Cols(Column).DateFromString() <> Nothing Then
                            Return True
                        Else
                            Return False
                        End If
                    Case TableDataDataType.DecimalType
                        If Cols(Column).DecimalFromString() <> 0D Then
                            Return True
                        Else
                            Return False
                        End If
                    Case TableDataDataType.IntegerType
                        If Cols(Column).IntFromString() <> 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    Case Else
                        If Cols(Column).Length > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                End Select
            Catch
                ' Any failure while checking is treated as data present, so the row is not dropped
                ' because of a bad cell.
                Return True
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns "" when no cell has data. Otherwise it joins every column, empty ones included, with
    ''' the delimiter; cells "1", "" and "x" give "1&lt;tab&gt;&lt;tab&gt;x" with a tab delimiter.
    ''' </summary>
    Public ReadOnly Property RowString As String
        Get
            Dim str As New Text.StringBuilder
            Dim blnNoData As Boolean = True
            For lngX As Integer = 0 To ColumnDefinitions.Count - 1
                If ColHasData(lngX) Then
                    blnNoData = False
                    Exit For
                End If
            Next
            If blnNoData = False Then
                For lngX As Integer = 0 To ColumnDefinitions.Count - 1
                    If lngX > 0 Then
                        str.Append(strColDelimiter)
                    End If
                    ' Values are read through ColString, so they appear in their formatted form,
                    ' with any delimiter again replaced by two spaces.
                    str.Append(Me.ColString(lngX).Replace(strColDelimiter, "  "))
                Next
                Return str.ToString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the same formatted values as RowString but as a list, without delimiter replacement.
    ''' </summary>
    Public ReadOnly Property RowList As List(Of String)
        Get
            ' returns null if no column has data
            Try


                Dim Ret As New List(Of String)
                Dim blnNoData As Boolean = True
                For lngX As Integer = 0 To ColumnDefinitions.Count - 1
                    If ColHasData(lngX) Then
                        blnNoData = False
                        Exit For
                    End If
                Next
                If blnNoData = False Then
                    For lngX As Integer = 0 To ColumnDefinitions.Count - 1
                        Ret.Add(Me.ColString(lngX))
                    Next
                    Return Ret
                Else
                    Return Nothing
                End If
            Catch
                ' Any exception while building yields Nothing, the same result as a row with no
                ' data, so callers cannot distinguish the two.
                Return Nothing
            End Try
        End Get
    End Property

End Class
