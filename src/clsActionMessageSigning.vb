' Holds the settings for signing messages with a certificate from either a certificate store or a
' PFX file, and works out from them whether signing is on and how to describe it. The subject is
' split on commas whenever it changes, and the CN, O, E and OU getters search those cached parts.
' None of the derived properties is saved to JSON or LiteDB.
Imports Newtonsoft.Json
Public Class clsActionMessageSigning
    Public Property CertStore As String = ""
    Public Property CertSubject As String
        Get
            Return strSubject
        End Get
        Set(value As String)
            ' The subject is re-split only when the value changes, so the parts list stays Nothing
            ' until a subject other than the empty string is assigned.
            If value <> strSubject Then
                strSubject = value
                strSubjectParts = strSubject.SplitToList(",")
            End If
        End Set
    End Property

    Public Property CertPFXFile As String = ""
    Public Property CertPFXPassword As String = ""

    Public ReadOnly Property Enabled As Boolean
        Get
            ' Signing needs a certificate source, either a store or a PFX file, plus a subject.
            If (Not String.IsNullOrEmpty(CertStore) Or Not String.IsNullOrEmpty(CertPFXFile)) AndAlso Not String.IsNullOrEmpty(CertSubject) Then Return True
            Return False
        End Get

    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CertSubjectCN As String
        Get
            Return FindSubjectPart("CN")
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CertSubjectO As String
        Get
            Return FindSubjectPart("O")
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CertSubjectE As String
        Get
            Return FindSubjectPart("E")
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CertSubjectOU As String
        Get
            Return FindSubjectPart("OU")
        End Get
    End Property
    Private strSubject As String = ""
    Private strSubjectParts As List(Of String)
    Private Function FindSubjectPart(CN As String) As String
        Try
            For Each s In strSubjectParts
                ' Only the part's key is uppercased and trimmed, so callers must pass the key in
                ' uppercase.
                If CN = s.ExtractTo("=").ToUpper.Trim Then
                    Return s.ExtractAfter("=").Trim
                End If
            Next
            Return ""
        Catch
            ' This also covers the parts list not yet being built, when the For Each throws.
            Return ""
        End Try
    End Function
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CertDescription As String
        Get
            If Not String.IsNullOrEmpty(CertSubject) Then
                ' When both a PFX file and a store are set, the PFX file wins.
                If Not String.IsNullOrEmpty(CertPFXFile) Then Return $"PFX File: {CertSubject}"
                If Not String.IsNullOrEmpty(CertStore) Then Return $"{CertStore}: {CertSubject}"
            End If
            Return "Not Signed"
        End Get
    End Property
End Class
