' Keeps a list of OAuth provider definitions in memory and stores them in a password-protected
' LiteDB file inside the data folder given to the constructor. Load refills Items from the
' Providers collection. Save and SaveProvider update or insert records, and Delete removes a
' record from both the file and the list; each of these opens its own database connection from
' ConnectionString. The lookup properties scan Items, comparing provider type and name without
' regard to case. Each provider holds its endpoints, client credentials, query parameters and
' scopes, and builds its scope string by merging the default scopes with scopes the caller
' supplies.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsOAuthProviders

#Region "Variable Declarations"

    ''' <summary>
    ''' Held encoded here and replaced by its decoded value in the constructor; ReadOnly still
    ''' allows that assignment inside New.
    ''' </summary>
    Private ReadOnly strPassword As String = "<ENCRYPTED_DATABASE_PASSWORD>"

    ''' <summary>
    ''' Placed directly in front of the database filename with no separator added, so it must end
    ''' with its own directory separator.
    ''' </summary>
    Private ReadOnly strDataPath As String = String.Empty

#End Region

#Region "Constructors"

    Public Sub New(ByVal DataPath As String)
        strDataPath = DataPath
        strPassword = strPassword.DecryptStringFromBase64
        ' These mapper settings are global to LiteDB, so they apply to every use of the global
        ' mapper in the process; they keep empty strings and surrounding whitespace in provider
        ' fields exactly as stored.
        BsonMapper.Global.EmptyStringToNull = False
        BsonMapper.Global.TrimWhitespace = False
    End Sub

#End Region

#Region "Properties"
    Public Property Items As List(Of clsOAuthProvider) = New List(Of clsOAuthProvider)
    ''' <summary>
    ''' Returns the first provider whose type matches, ignoring case. When nothing matches, or a
    ''' comparison throws (for example on a null type), it returns a new default provider rather
    ''' than Nothing, so callers always get an object.
    ''' </summary>
    Default Public ReadOnly Property Provider(ByVal ForType As String) As clsOAuthProvider
        Get
            Try
                For Each itm In Items
                    If itm.ProviderType.ToLower = ForType.ToLower Then
                        Return itm
                    End If
                Next
                Return New clsOAuthProvider
            Catch ex As Exception
                Return New clsOAuthProvider
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Unlike Provider, this returns Nothing when no item matches both type and name, ignoring
    ''' case, and also on error.
    ''' </summary>
    Public ReadOnly Property ProviderForName(ByVal ForType As String, ByVal ForName As String) As clsOAuthProvider
        Get
            Try
                For Each itm In Items
                    If itm.ProviderType.ToLower = ForType.ToLower AndAlso itm.Name.ToLower = ForName.ToLower Then
                        Return itm
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds a new list, so callers can change it without touching Items; a comparison that throws
    ''' returns Nothing, not an empty list.
    ''' </summary>
    Public ReadOnly Property ProvidersForType(ByVal ForType As String) As List(Of clsOAuthProvider)
        Get
            Try
                Dim TheseItems As List(Of clsOAuthProvider) = New List(Of clsOAuthProvider)
                For Each itm In Items
                    If itm.ProviderType.ToLower = ForType.ToLower Then
                        TheseItems.Add(itm)
                    End If
                Next
                Return TheseItems
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property ProviderCountForType(ByVal ForType As String) As Integer
        Get
            Try
                Dim intCount As Integer
                For Each itm In Items
                    If itm.ProviderType.ToLower = ForType.ToLower Then
                        intCount += 1
                    End If
                Next
                Return intCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Compares _id with plain string equality instead of lowercasing it as the type and name
    ''' lookups do.
    ''' </summary>
    Public ReadOnly Property ProviderForId(ByVal Id As String) As clsOAuthProvider
        Get
            Try
                For Each itm In Items
                    If itm._id = Id Then
                        Return itm
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Pairs display text with a provider type for selection lists. A fixed Generic entry comes
    ''' first, then one entry for each provider that allows custom use, so two providers of the same
    ''' type give two entries with the same value.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ProvidersList As List(Of clsKeyValuePair)
        Get
            Dim TheseProviders As List(Of clsKeyValuePair) = New List(Of clsKeyValuePair)
            TheseProviders.Add(New clsKeyValuePair("Generic", "Generic"))
            For Each itm In Items
                If itm.AllowCustom Then
                    TheseProviders.Add(New clsKeyValuePair($"ThinkAutomation App: {itm.Name}", itm.ProviderType))
                End If
            Next
            Return TheseProviders
        End Get
    End Property

    ''' <summary>
    ''' Uses the same filter but removes duplicates by exact type string; Contains is
    ''' case-sensitive, so types that differ only in case both appear, while a provider of type
    ''' Generic is not listed twice.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ProviderTypesList As List(Of String)
        Get
            Dim Providers As List(Of String) = New List(Of String)
            Providers.Add("Generic")
            For Each itm In Items
                If itm.AllowCustom Then
                    If Not Providers.Contains(itm.ProviderType) Then Providers.Add(itm.ProviderType)
                End If
            Next
            Return Providers
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ConnectionString As String
        Get
            Return $"Filename={ strDataPath}MetaOAuthProviders.db;password={ strPassword}"
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Retrieve the credentials
    ''' </summary>
    Public Sub Load()
        Try
            Dim accessLog As New clsSolutions
            ' Items is cleared before the database opens, so if the open fails the list is left
            ' empty.
            Items.Clear
            Using db As LiteDatabase = New LiteDatabase($"{ConnectionString};ReadOnly=true")
                Dim col = db.GetCollection(Of clsOAuthProvider)("Providers")
                ' First reads only ids and names, ordered by id, then fetches each full record in
                ' its own Try, so a record that fails to load is skipped instead of aborting the
                ' whole load.
                Dim ProviderRef = col.Query().OrderBy(Function(x) x._id).Select(Function(x) New With {x._id, x.Name}).ToList()
                For Each ref In ProviderRef
                    Try
                        Dim tmp As clsOAuthProvider = col.FindOne(Function(x) x._id.Equals(ref._id))
                        If tmp IsNot Nothing Then Items.Add(tmp)
                    Catch ex As Exception
                    End Try
                Next
            End Using
        Catch ex As Exception
            Call TGlobals.SystemError("clsOAuthProviders.Load", "")
        End Try
    End Sub

    ''' <summary>
    ''' Save updates
    ''' </summary>
    ''' <returns></returns>
    Public Function Save() As Boolean
        Try
            ' Update returns False when no record has the item's _id, and the item is then
            ' inserted. Records whose items were removed from the list stay in the file; only
            ' Delete removes them.
            Using db As LiteDatabase = New LiteDatabase($"{ConnectionString}")
                Dim col = db.GetCollection(Of clsOAuthProvider)("Providers")
                For Each itm In Items
                    If Not col.Update(itm) Then
                        col.Insert(itm)
                    End If
                Next
                Return True
            End Using
        Catch ex As Exception
            Call TGlobals.SystemError("clsOAuthProviders.Save", "")
            Return False
        End Try
    End Function

    Public Function SaveProvider(ByVal P As clsOAuthProvider) As Boolean
        Try
            Using db As LiteDatabase = New LiteDatabase($"{ConnectionString}")
                Dim col = db.GetCollection(Of clsOAuthProvider)("Providers")
                If Not col.Update(P) Then
                    col.Insert(P)
                End If
                ' clsOAuthProvider defines no Equals, so Contains compares references and a
                ' different instance with the same _id is added as a second list entry.
                If Not Items.Contains(P) Then
                    Items.Add(P)
                End If
                Return True
            End Using
        Catch ex As Exception
            Call TGlobals.SystemError("clsOAuthProviders.SaveProvider", "")
            Return False
        End Try
    End Function
    Public Function Delete(ByVal Id As String) As Boolean
        Try
            Using db As LiteDatabase = New LiteDatabase($"{ConnectionString}")
                Dim col = db.GetCollection(Of clsOAuthProvider)("Providers")
                ' Deletes by _id in the file first. The item is then removed from memory whether
                ' or not the file held it, and the return value reflects only the file delete.
                Dim blnOk As Boolean = col.Delete(Id)
                Dim thisItm = ProviderForId(Id)
                If thisItm IsNot Nothing Then Items.Remove(thisItm)
                Return blnOk
            End Using
        Catch ex As Exception
            Call TGlobals.SystemError("clsOAuthProviders.Delete", "")
            Return False
        End Try
    End Function

    Public Overrides Function ToString() As String
        ' Properties marked JsonIgnore are left out, so the output holds the Items list rather
        ' than the derived lists or the connection string.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

    ''' <summary>
    ''' Reads a provider definition from a JSON file, appends it and then saves every item, not only
    ''' the new one. An empty file or invalid JSON returns False and leaves Items untouched, but if
    ''' Save fails the new item stays in memory.
    ''' </summary>
    Public Function AddNewProvider(ByVal JsonPath As String) As Boolean
        Try
            Dim strJson = JsonPath.ReadFileToString
            If strJson.Length = 0 Then Return False
            Dim obj = JsonConvert.DeserializeObject(Of clsOAuthProvider)(strJson)
            If obj IsNot Nothing Then
                Items.Add(obj)
                Return Save()
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Class

Public Class clsOAuthProvider
    ''' <summary>
    ''' Key used by ProviderForId and Delete; the constructor sets it to a fresh value from
    ''' TGlobals.UniqueKey.
    ''' </summary>
    Public Property _id As String
    Public Property ProviderType As String = "Generic"
    Public Property Name As String = ""
    Public Property Svg As String = ""
    Public Property AllowCustom As Boolean
    'OAuth
    Public Property Endpoint As String = ""
    Public Property TokenEndpoint As String = ""
    Public Property ClientId As String = ""
    Public Property ClientSecret As String = ""
    Public Property ListenPort As Integer
    Public Property CodeChallenge As Boolean
    Public Property BasicAuth As Boolean
    Public Property AuthQueryParams As List(Of clsKeyValuePair)
    Public Property TokenQueryParams As List(Of clsKeyValuePair)

    ''' <summary>
    ''' Placed between scopes when Scope joins them, with no separator at the start or end.
    ''' </summary>
    Public Property ScopeSeparator As String = " "

    Public Property RestHost As String = ""

    Public Property ScopesDefault As List(Of String)
    Public Property ScopesAvailable As List(Of String)
    Public Property SvgWidth As Integer = 32

    ''' <summary>
    ''' Renders parameters with a non-empty name as a two-column Field|Value table. Row index r
    ''' advances only for kept entries, so skipped blank names leave no gap rows.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property AuthQueryParamsTableString As String
        Get
            If AuthQueryParams.Count > 0 Then
                Dim r = 0
                Dim mt As clsTableData = New clsTableData("", "")
                mt.FormatString = "Field|Value"
                For Each itm In AuthQueryParams
                    If itm.Name.Length > 0 Then
                        mt.RowColString(r, 0) = itm.Name
                        mt.RowColString(r, 1) = itm.Value
                        r += 1
                    End If
                Next
                Return mt.TableString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same layout as AuthQueryParamsTableString, built from the token request parameters.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property TokenQueryParamsTableString As String
        Get
            If TokenQueryParams.Count > 0 Then
                Dim r = 0
                Dim mt As clsTableData = New clsTableData("", "")
                mt.FormatString = "Field|Value"
                For Each itm In TokenQueryParams
                    If itm.Name.Length > 0 Then
                        mt.RowColString(r, 0) = itm.Name
                        mt.RowColString(r, 1) = itm.Value
                        r += 1
                    End If
                Next
                Return mt.TableString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Creates every list so the table and scope properties can loop over them without null checks;
    ''' AllowCustom starts True, so new providers appear in ProvidersList.
    ''' </summary>
    Public Sub New()
        _id = TGlobals.UniqueKey
        ScopesDefault = New List(Of String)
        ScopesAvailable = New List(Of String)
        AuthQueryParams = New List(Of clsKeyValuePair)
        TokenQueryParams = New List(Of clsKeyValuePair)
        AllowCustom = True
        ScopeSeparator = " "
    End Sub

    ''' <summary>
    ''' Merges ScopesDefault with AdditionalScopes into one string joined by ScopeSeparator. Default
    ''' scopes are trimmed and duplicates removed by exact match. Additional scopes may be split by
    ''' spaces, semicolons or commas, and one is skipped if it matches any scope already collected,
    ''' ignoring case. Example: defaults read and write with additional "Read;profile" and separator
    ''' " " gives "read write profile".
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Default Public ReadOnly Property Scope(ByVal AdditionalScopes As String) As String
        Get
            Try
                Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
                Dim UniqueScope As List(Of String) = New List(Of String)
                Dim StrScopes As String
                For Each StrScopes In ScopesDefault
                    If Not String.IsNullOrEmpty(StrScopes) AndAlso Not UniqueScope.Contains(StrScopes.Trim()) Then UniqueScope.Add(StrScopes.Trim())
                Next
                If Not String.IsNullOrEmpty(AdditionalScopes) Then
                    ' Spaces and semicolons become commas, so one split handles all three
                    ' separators.
                    AdditionalScopes = AdditionalScopes.Replace(" ", ",")
                    AdditionalScopes = AdditionalScopes.Replace(";", ",")
                    Dim Scopes As List(Of String) = AdditionalScopes.SplitToList(",", True)
                    For Each strScope As String In Scopes
                        If strScope.Trim.Length > 0 Then
                            Dim blnFound = False
                            For Each StrScopes In UniqueScope
                                If strScope.ToLower.Trim = StrScopes.ToLower.Trim Then
                                    blnFound = True
                                    Exit For
                                End If
                            Next
                            If Not blnFound Then
                                If Not UniqueScope.Contains(strScope.Trim) Then UniqueScope.Add(strScope.Trim)
                            End If
                        End If
                    Next
                End If
                For Each StrScopes In UniqueScope
                    If Not String.IsNullOrEmpty(StrScopes) Then
                        If sb.Length > 0 Then
                            sb.Append(ScopeSeparator)
                        End If
                        sb.Append(StrScopes)
                    End If
                Next
                Return sb.ToString()
            Catch ex As Exception
                ' Errors are logged and an empty string is returned, so the caller then sends no
                ' scopes at all.
                Call TGlobals.SystemError("clsOAuthProvider.Scope", "")
                Return ""
            End Try
        End Get
    End Property
End Class
