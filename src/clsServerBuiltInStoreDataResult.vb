' Carries the outcome of a built-in store data operation: database and collection names, an error
' message, an assigned value, log lines and a record count. ToString serializes it to compact
' JSON, and ToStringEncoded uses the encoded settings. The SQL text, file bytes and derived
' properties are marked JsonIgnore, so that JSON leaves them out.
Imports System.Text
Imports Newtonsoft.Json

Public Class clsServerBuiltInStoreDataResult

    Public Property DatabaseName As String = ""
    Public Property CollectionName As String = ""

    Public Property ErrorMessage As String = ""
    Public Property AssignValue As String = ""

    Public Property Log() As List(Of String) = New List(Of String)

    Public Property RecordsAffected As Long
    Public Property HasRecordsAffected As Boolean


    <JsonIgnore>
    Public Property SQL As String = ""

    <JsonIgnore>
    Public Property FileContent As Byte()

    <JsonIgnore>
    Public ReadOnly Property Key As String
        Get
            ' For example, "Sales" and "Orders" give "sales.orders".
            Return $"{DatabaseName.ToLower}.{CollectionName.ToLower}"
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property Success As Boolean
        Get
            ' Success depends only on ErrorMessage. A null or empty message counts as success.
            If String.IsNullOrEmpty(ErrorMessage) = False Then
                Return False
            End If
            Return True
        End Get
    End Property


    <JsonIgnore>
    Public ReadOnly Property LogLines As String
        Get
            Try
                If Log IsNot Nothing Then
                    Dim sb As New StringBuilder
                    For Each Line In Log
                        sb.AppendLine(Line)
                    Next
                    ' Lines are joined with line breaks and the whole result is trimmed, which
                    ' drops leading and trailing blank lines. A null Log gives "".
                    Return sb.ToString.Trim
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property LogLinesKnowledgeStore As String
        Get
            Try
                If Log IsNot Nothing Then
                    Dim sb As New StringBuilder
                    For Each Line In Log
                        ' The replacements run in order on each line. For example, "Document x
                        ' with id 5" becomes "Knowledge base x with title 5".
                        Line = Line.Replace("Document ", "Knowledge base ")
                        Line = Line.Replace(" embedded database ", " ")
                        Line = Line.Replace("KnowledgeBase_Store.", "")
                        Line = Line.Replace(" with id ", " with title ")
                        sb.AppendLine(Line)
                    Next
                    Return sb.ToString.Trim
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function

    Public Function ToStringEncoded() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompresssedEncoded)
    End Function

End Class
