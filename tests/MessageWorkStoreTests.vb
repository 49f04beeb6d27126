Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' Message work on stores: the embedded document, file and knowledge stores and full text search.
Public Class MessageWorkStoreTests

    Public Sub New()
        MessageWorkFieldsTests.EnsureSettings()
    End Sub

    Private Shared Function UniqueName(Prefix As String) As String
        Return Prefix & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub DocumentStoreInsertsQueriesWithParametersAndDeletes()
        Dim Data As New clsServerBuiltInStoreData
        Dim DbName As String = UniqueName("MsgWork")
        Dim Store = Function(Op As String) New clsActionBuiltInStore With {.DatabaseName = DbName, .CollectionName = "Orders", .Operation = Op}

        Dim Ins = Store("Insert")
        Ins.Json = "{""name"":""Ann"",""qty"":3}"
        Dim AnnId As String = Data.BuiltInStore(Ins).AssignValue
        Assert.False(String.IsNullOrEmpty(AnnId))
        Ins = Store("Insert")
        Ins.Json = "{""_id"":""b1"",""name"":""Bob"",""qty"":5}"
        Assert.Equal("b1", Data.BuiltInStore(Ins).AssignValue)
        ' Insert with a known id updates the document.
        Ins = Store("Insert")
        Ins.Json = "{""_id"":""b1"",""name"":""Bob"",""qty"":7}"
        Assert.Equal("b1", Data.BuiltInStore(Ins).AssignValue)

        Dim Query = Store("SQL")
        Query.SQL = "SELECT name FROM Orders WHERE qty > @min ORDER BY name"
        Query.SQLParameters = "@min" & vbTab & "int32" & vbTab & "2"
        Query.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.Text
        Dim Rows = Data.BuiltInStore(Query)
        Assert.Equal("", Rows.ErrorMessage)
        Assert.Equal("Ann" & vbCrLf & "Bob", Rows.AssignValue)
        Assert.Equal(2, Rows.RecordsAffected)

        Query = Store("SQL")
        Query.SQL = "SELECT * FROM Orders WHERE qty > @min"
        Query.SQLParameters = "min" & vbTab & "int32" & vbTab & "6"
        Query.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.Json
        ' One row comes back as an object.
        Dim One = Newtonsoft.Json.Linq.JObject.Parse(Data.BuiltInStore(Query).AssignValue)
        Assert.Equal(7, CInt(One("qty")))

        Query = Store("SQL")
        Query.SQL = "SELECT name, qty FROM Orders ORDER BY qty"
        Query.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.CSV
        Dim Csv As String() = Data.BuiltInStore(Query).AssignValue.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"name,qty", "Ann,3", "Bob,7"}, Csv)
        ' A GROUP BY select list may have spaces after its commas.
        Query = Store("SQL")
        Query.SQL = "SELECT name, SUM(qty) FROM Orders GROUP BY name"
        Query.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.CSV
        Dim Grouped = Data.BuiltInStore(Query)
        Assert.Equal("", Grouped.ErrorMessage)
        Assert.Equal({"name,qty", "Ann,3", "Bob,7"}, Grouped.AssignValue.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' Only the select list is rewritten, not the GROUP BY column of the same name.
        Query = Store("SQL")
        Query.SQL = "SELECT name FROM Orders GROUP BY name"
        Query.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.CSV
        Dim Names = Data.BuiltInStore(Query)
        Assert.Equal("", Names.ErrorMessage)
        Assert.Equal({"name", "Ann", "Bob"}, Names.AssignValue.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The database is listed once, with no "-log" file left beside it.
        Assert.Single(Data.GetDatabases.Where(Function(D) D.StartsWith(DbName)))

        Dim GetB = Store("Get")
        GetB.ExistingId = "b1"
        Assert.Contains("""qty"": 7", Data.BuiltInStore(GetB).AssignValue.Replace(""":7", """: 7"))
        Dim Del = Store("Delete")
        Del.ExistingId = "b1"
        Assert.Equal("b1", Data.BuiltInStore(Del).AssignValue)
        Dim Count = Store("SQL")
        Count.SQL = "DELETE FROM Orders WHERE qty = 3"
        Assert.Equal("1", Data.BuiltInStore(Count).AssignValue)

        ' Bad names are refused before any file is opened.
        Assert.Contains("No collection name", Data.BuiltInStore(New clsActionBuiltInStore With {.DatabaseName = DbName, .Operation = "Insert"}).ErrorMessage)
        Assert.Contains("is invalid", Data.BuiltInStore(New clsActionBuiltInStore With {.DatabaseName = DbName, .CollectionName = "_sys", .Operation = "Get"}).ErrorMessage)
        Assert.Equal("Invalid operation", Data.BuiltInStore(Store("Rename")).ErrorMessage)
        Assert.Equal(DbName, Data.BuiltInStore(New clsActionBuiltInStore With {.DatabaseName = DbName, .Operation = "Drop Database"}).AssignValue)
    End Sub

    <Fact>
    Public Sub FileStoreSavesGetsListsAndDeletes()
        Dim Data As New clsServerBuiltInStoreData
        Dim DbName As String = UniqueName("MsgFiles")
        Dim Folder As String = Path.Combine(Path.GetTempPath(), UniqueName("MsgWorkFiles"))
        Directory.CreateDirectory(Folder)
        Dim Local As String = Path.Combine(Folder, "notes.txt")
        File.WriteAllText(Local, "stored text")
        Dim Files = Function(Op As String) New clsActionBuiltInStoreFiles With {.DatabaseName = DbName, .CollectionName = "Docs", .Operation = Op}

        Dim Save = Files("Save")
        Save.LocalPath = Local
        Save.StorePath = "/letters/"
        Dim Saved = Data.BuiltInStoreFiles(Save, True)
        Assert.Equal("", Saved.ErrorMessage)
        Assert.Contains("$/letters/notes.txt", Saved.AssignValue)

        Dim List = Files("List")
        List.StorePath = "/letters/*.txt"
        List.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.Json
        Dim Listed = Newtonsoft.Json.Linq.JArray.Parse(Data.BuiltInStoreFiles(List, True).AssignValue)
        Assert.Equal("$/letters/notes.txt", CStr(Assert.Single(Listed)("Id")))

        Dim GetIt = Files("Get")
        GetIt.StorePath = "/letters/notes.txt"
        GetIt.SaveTo = Path.Combine(Folder, "out", "x.txt")
        Directory.CreateDirectory(Path.Combine(Folder, "out"))
        Dim Got = Data.BuiltInStoreFiles(GetIt, True)
        Assert.Equal("", Got.ErrorMessage)
        Assert.Equal("stored text", File.ReadAllText(Got.AssignValue))

        Dim Del = Files("Delete")
        Del.StorePath = "/letters/notes.txt"
        Assert.Equal("$/letters/notes.txt", Data.BuiltInStoreFiles(Del, True).AssignValue)
        Del = Files("Delete")
        Del.StorePath = "/letters/notes.txt"
        Assert.Contains("No file at", Data.BuiltInStoreFiles(Del, True).ErrorMessage)
    End Sub

    <Fact>
    Public Sub KnowledgeSearchRanksByKeywordsAndFillsTheCache()
        Dim Cache As New clsKnowledgeStoreCache
        Dim Data As New clsServerBuiltInStoreData(Cache)
        Dim DbName As String = UniqueName("MsgKb")
        For Each Item In {New clsKnowledgeStoreItem With {._id = "Invoices", .Text = "Pay invoices within 30 days.", .Keywords = "invoic 3,pay 1", .Tokens = 10},
                          New clsKnowledgeStoreItem With {._id = "Holidays", .Text = "Book leave two weeks ahead.", .Keywords = "holiday 2,leav 2", .Tokens = 10},
                          New clsKnowledgeStoreItem With {._id = "Refunds", .Text = "Refunds go back on the invoice card.", .Keywords = "refund 3,invoic 1", .Tokens = 10}}
            Dim Ins As New clsActionBuiltInStore With {.DatabaseName = DbName, .CollectionName = "Help", .Operation = "Insert", .Json = Item.ToString}
            Assert.Equal(Item._id, Data.BuiltInStore(Ins).AssignValue)
        Next
        Dim Query As New clsKnowledgeStoreItem With {.Keywords = "invoic,pay", .Tokens = 1000, .TextLength = 10000}
        Dim Search As New clsActionBuiltInStore With {.DatabaseName = DbName, .CollectionName = "Help", .Operation = "KBSearch", .Json = Query.ToString, .SQL = "5"}
        Dim Found = Newtonsoft.Json.Linq.JArray.Parse(Data.BuiltInStore(Search).AssignValue)
        ' "Invoices" has all its weight in the search (100), "Refunds" a quarter (25).
        Assert.Equal({"Invoices", "Refunds"}, Found.Select(Function(F) CStr(F("Title"))).ToArray)
        Assert.Equal(100.0, CDbl(Found(0)("Similarity")))
        Assert.True(Cache.HasCollection("Help"))
        Assert.Equal(3, Cache.Count)
        ' A second search is answered from the cache; an update of the collection clears it.
        Assert.Contains("using cache", Data.BuiltInStore(Search).LogLines)
        Dim Upd As New clsActionBuiltInStore With {.DatabaseName = DbName, .CollectionName = "Help", .Operation = "Update", .ExistingId = "Holidays", .Json = "{""Keywords"":""holiday 1""}"}
        Assert.Equal("Holidays", Data.BuiltInStore(Upd).AssignValue)
        Assert.False(Cache.HasCollection("Help"))
    End Sub

    <Fact>
    Public Sub CosineSimilarityComparesEmbeddings()
        Dim A As New clsKnowledgeStoreCachedItem, B As New clsKnowledgeStoreCachedItem
        A.SetEmbeddingsFromString("1,0")
        B.SetEmbeddingsFromString("1,1")
        Assert.Equal(0.7071, A(B))
        ' Vectors of other lengths never match.
        B.SetEmbeddingsFromString("1,1,1")
        Assert.Equal(-1.0, A(B))
    End Sub

    <Fact>
    Public Sub FtsMatchTextQuotesWordsAndKeepsOperators()
        Assert.Equal("invoice AND ""o'brien""", New clsActionFTS With {.Key = "invoice and o'brien"}.MatchText)
        Assert.Equal("invoice OR paid", New clsActionFTS With {.Key = "invoice  or paid"}.MatchText)
        Assert.Equal("invoice", New clsActionFTS With {.Key = "invoice"}.MatchText)
        ' A key already in single or double quotes is one phrase.
        Assert.Equal("""late payment""", New clsActionFTS With {.Key = "'late payment'"}.MatchText)
        Assert.Equal("""late payment""", New clsActionFTS With {.Key = """late  payment"""}.MatchText)
    End Sub

End Class
