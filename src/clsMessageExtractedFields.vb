' Holds the extracted-field values for one message, keyed by lowercased field name, with each
' field also carrying a zero-based Index in the order it was added. The constructor seeds the
' collection from the message's automation action list, Add hands out Indexes from a shared
' counter, and Remove shifts later Indexes down so that Indexes 0 to Count-1 stay filled. Json
' depends on that unbroken numbering to emit fields in Index order, mapping each field type to a
' JSON bool, string or number. The dictionary and the counter are updated without a common lock
' and are kept in step by Add, Remove and Clear, so changing Items directly bypasses the counter.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Globalization
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsMessageExtractedFields

    ''' <summary>
    ''' The key is the field name lowercased; going through Add, Remove and the indexer keeps the
    ''' key form and the Index numbering consistent.
    ''' </summary>
    Public Property Items As ConcurrentDictionary(Of String, clsMessageExtractedField)
    Private ReadOnly ThisMessage As clsMessage

    ''' <summary>
    ''' Fields added minus fields removed, and also the source of the next Index handed out in Add.
    ''' </summary>
    Private intCount As Integer

    Public Sub New(ForMessage As clsMessage)
        ThisMessage = ForMessage
        Items = New ConcurrentDictionary(Of String, clsMessageExtractedField)
        CreateItems()
    End Sub

    ''' <summary>
    ''' Creates one field per ExtractFields entry of the automation's action list, in that list's
    ''' order, so the first entry gets Index 0. With no action list the collection stays empty. An
    ''' exception is reported through SystemError and stops the seeding partway.
    ''' </summary>
    Private Sub CreateItems()

        Try
            If ThisMessage.Automation.ActionList IsNot Nothing Then
                For Each ThisField As clsActionExtractField In ThisMessage.Automation.ActionList.ExtractFields

                    Dim ThisMessageField As New clsMessageExtractedField(ThisField)
                    Add(ThisMessageField)

                Next
            End If


        Catch ex As Exception
            SystemError("clsMessageExtractedFields.CreateItems", "")
        End Try

    End Sub

    Public Function Add(ThisField As clsMessageExtractedField) As clsMessageExtractedField
        Try

            ' Names that differ only in case map to the same key, so a duplicate is not stored and
            ' the passed-in object is returned as is, with no Index assigned.
            If Not Items.ContainsKey(ThisField.Name.ToLower) Then
                If Items.TryAdd(ThisField.Name.ToLower, ThisField) Then
                    ' Increment returns the new count, so the first field gets 1-1=0 and the
                    ' second gets 1. A number is used up only when TryAdd succeeds.
                    ThisField.Index = Interlocked.Increment(intCount) - 1
                    Return ThisField
                Else
                    ' Reached when another thread stored the same key between the ContainsKey
                    ' check and TryAdd.
                    Return Nothing
                End If
            Else
                Return ThisField
            End If


        Catch ex As Exception
            SystemError("clsMessageExtractedFields.Add", "")
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return intCount
        End Get
    End Property

    ''' <summary>
    ''' The lookup lowercases the name, so case does not matter. A null name throws inside the Try
    ''' and gives False.
    ''' </summary>
    Public Function Remove(FieldName As String) As Boolean
        Try
            If Items.ContainsKey(FieldName.ToLower) Then
                Dim tValue As clsMessageExtractedField = Nothing
                If Items.TryRemove(FieldName.ToLower, tValue) Then
                    ' Fields added after the removed one move down one Index, so Indexes stay contiguous.
                    For Each ThisKey As KeyValuePair(Of String, clsMessageExtractedField) In Items
                        ' Example: with Indexes 0, 1 and 2, removing Index 1 turns the old 2 into
                        ' 1, leaving 0 and 1.
                        If ThisKey.Value.Index > tValue.Index Then ThisKey.Value.Index -= 1
                    Next
                    Interlocked.Decrement(intCount)
                    ' Keeps Count from going below zero.
                    If intCount < 0 Then intCount = 0
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Also resets the counter, so the next Add starts again at Index 0.
    ''' </summary>
    Public Sub Clear()
        Items.Clear()
        intCount = 0
    End Sub

    ''' <summary>
    ''' The lookup lowercases the name, so case does not matter. A missing key or a null name gives
    ''' Nothing rather than an exception.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Default Public ReadOnly Property Item(FieldName As String) As clsMessageExtractedField
        Get
            Try
                Dim tValue As clsMessageExtractedField = Nothing
                If Items.TryGetValue(FieldName.ToLower, tValue) Then
                    Return tValue
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scans every item in turn. An Index that is not present, such as a negative one or one at or
    ''' above Count, gives Nothing.
    ''' </summary>
    Public ReadOnly Property ItemForIndex(Index As Integer) As clsMessageExtractedField
        Get
            Try

                For Each ThisKey As KeyValuePair(Of String, clsMessageExtractedField) In Items
                    If ThisKey.Value.Index = Index Then
                        Return ThisKey.Value
                    End If
                Next
                Return Nothing


            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property First As clsMessageExtractedField
        Get
            Try
                If Items.Count > 0 Then
                    ' ConcurrentDictionary does not enumerate in insertion order, so this need not
                    ' be the field with Index 0.
                    Return Items.FirstOrDefault.Value
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property Json As String
        Get
            Try

                Dim tJson As New Chilkat.JsonObject
                Dim sFieldName As String
                Dim ThisField As clsMessageExtractedField = Nothing

                ' Walking Indexes 0 to Items.Count-1 makes the output follow insertion order. If
                ' an Index is missing, ItemForIndex gives Nothing, the next line throws, and the
                ' whole property returns "".
                For i = 0 To Items.Count - 1
                    ThisField = ItemForIndex(i)
                    ' A non-blank InsertField, after trimming, replaces Name as the JSON key.
                    sFieldName = ThisField.InsertField.Trim
                    If sFieldName.Length = 0 Then sFieldName = ThisField.Name
                    Select Case ThisField.FieldType
                        Case ExtractFieldType.TypeBoolean
                            ' Index -1 appends the member at the end of the object.
                            tJson.AddBoolAt(-1, sFieldName, ThisField.Value.BoolFromString)
                        Case ExtractFieldType.TypeDateTime, ExtractFieldType.TypeDate
                            tJson.AddStringAt(-1, sFieldName, ThisField.Value.DateFromString.DateAndTimeStringJsonFormat)
                        Case ExtractFieldType.TypeDecimal
                            ' Invariant culture always writes a "." decimal point, so 1234.5 is
                            ' emitted as 1234.5 and never as 1234,5.
                            tJson.AddNumberAt(-1, sFieldName, ThisField.Value.DecimalFromString.ToString(CultureInfo.InvariantCulture))
                        Case ExtractFieldType.TypeSmallInt, ExtractFieldType.TypeInteger
                            tJson.AddNumberAt(-1, sFieldName, ThisField.Value.IntFromString.ToString)
                        Case ExtractFieldType.TypeSingle, ExtractFieldType.TypeDouble
                            tJson.AddNumberAt(-1, sFieldName, ThisField.Value.DblFromString.ToString(CultureInfo.InvariantCulture))
                        Case ExtractFieldType.TypeNumeric
                            Dim decValue As Decimal
                            If ThisField.Value.Length > 0 Then
                                ' Exponents and thousands separators are accepted, so "1,234.5"
                                ' becomes 1234.5. Empty or unparsable text is written as 0.
                                If Decimal.TryParse(ThisField.Value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, decValue) Then
                                    tJson.AddNumberAt(-1, sFieldName, decValue.ToString(CultureInfo.InvariantCulture))
                                Else
                                    tJson.AddNumberAt(-1, sFieldName, "0")
                                End If
                            Else
                                tJson.AddNumberAt(-1, sFieldName, "0")
                            End If
                        Case Else
                            ' A positive FieldLength caps the string at that length. Zero or less
                            ' means no cap.
                            If ThisField.FieldLength > 0 Then
                                tJson.AddStringAt(-1, sFieldName, ThisField.Value.Truncate(ThisField.FieldLength))
                            Else
                                tJson.AddStringAt(-1, sFieldName, ThisField.Value)
                            End If
                    End Select
                Next

                ' Non-compact emit gives indented, multi-line JSON.
                tJson.EmitCompact = False
                Return tJson.Emit

            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Serializes the whole object with the global settings. The indexer, First and Json are left
    ''' out by their JsonIgnore attributes.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
