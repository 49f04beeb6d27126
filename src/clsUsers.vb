' Keeps a thread-safe collection of users keyed by their _id, and refuses any user whose name is
' blank or already stored. Create and Add both go through IsValid, which finds existing names by
' scanning every user with UserForUsername. Add holds a lock so that two adds running at once
' cannot both pass that scan with the same name. Lookup, removal and clearing go straight to the
' concurrent dictionary without the lock, while SortedList, BackupJson and ToString build sorted,
' backup and serialized views of it.
Imports Newtonsoft.Json

Public Class clsUsers

   Dim _Items As Concurrent.ConcurrentDictionary(Of String, clsUser)
   Private ReadOnly _AddLock As New Object
   Public Property Items As Concurrent.ConcurrentDictionary(Of String, clsUser)
      Get
         Return _Items
      End Get
      Set(value As Concurrent.ConcurrentDictionary(Of String, clsUser))
         _Items = value
      End Set
   End Property

   Public Sub New()
      Items = New Concurrent.ConcurrentDictionary(Of String, clsUser)
   End Sub

   <JsonIgnore>
   <LiteDB.BsonIgnore>
   Default ReadOnly Property Create(Username As String) As clsUser
      Get
         Dim NewItem As New clsUser
         NewItem.UserName = Username
         If IsValid(NewItem) = False Then
            Return Nothing
         End If
         Return Add(NewItem)
      End Get
   End Property

   Public Function Add(ThisItem As clsUser) As clsUser
      Try
         ' Add a user to our collection
         SyncLock _AddLock
            ' Checking and adding inside one lock makes the name test and TryAdd act as a single
            ' step; TryAdd still fails on a duplicate _id even when the name is new.
            If IsValid(ThisItem) = False Then Return Nothing
            If Items.TryAdd(ThisItem._id, ThisItem) Then
               Return ThisItem
            Else
               Return Nothing
            End If
         End SyncLock
      Catch ex As Exception
         SystemError("colUsers.Add", "")
         Return Nothing
      End Try
   End Function

   Private Function IsValid(ThisUser As clsUser) As Boolean

      Try

         ' A Nothing UserName throws here, and the Catch turns that into False, the same result as
         ' a blank name.
         If ThisUser.UserName.Length = 0 Then
            SystemError("clsUsers.Add Username is blank", "")
            Return False
         End If

         ' Username must not exist
         If Me.UserForUsername(ThisUser.UserName) IsNot Nothing Then
            SystemError("clsUsers.Add Username exists", "")
            Return False
         End If

         Return True

      Catch
         Return False
      End Try

   End Function

   <JsonIgnore>
   <LiteDB.BsonIgnore>
   ReadOnly Property Count() As Integer
      Get
         Return Items.Count
      End Get
   End Property

   Public Sub Remove(Id As String)
      Try
         Dim tmp As clsUser = Nothing
         Items.TryRemove(Id, tmp)
      Catch
      End Try
   End Sub

   Public Sub Clear()
      Items.Clear()
   End Sub

   ReadOnly Property Item(Id As String) As clsUser
      Get
         Try
            Dim tmp As clsUser = Nothing
            If Items.TryGetValue(Id, tmp) Then
               Return tmp
            Else
               Return Nothing
            End If
         Catch
            Return Nothing
         End Try
      End Get
   End Property

   ReadOnly Property UserForUsername(Username As String) As clsUser
      Get
         Try
            ' This is a linear pass over all users, returning the first one whose name matches.
            For Each kvp In Items
               If kvp.Value.UserName = Username Then
                  Return kvp.Value
               End If
            Next
            Return Nothing

         Catch
            Return Nothing
         End Try
      End Get
   End Property

   <JsonIgnore>
   <LiteDB.BsonIgnore>
   ReadOnly Property SortedList() As List(Of clsUser)
      Get
         Try
            Dim tmp As New List(Of String)
            If Items.Count > 0 Then
               For Each kvp In Items
                  ' Each sort key is the name, a tab, then the id, so users with equal names are
                  ' ordered by id, and the id is later cut out after the first tab. For example,
                  ' "amy<tab>A7" sorts before "bob<tab>12".
                  tmp.Add(kvp.Value.UserName & vbTab & kvp.Value._id)
               Next
               tmp.Sort()
               Dim t As New List(Of clsUser)
               For Each s In tmp
                  Dim i As Integer = s.IndexOf(vbTab)
                  Dim Id As String = s.Substring(i + 1)
                  Dim ThisUser As clsUser = Item(Id)
                  ' A user removed between the two loops is silently left out of the result.
                  If ThisUser IsNot Nothing Then t.Add(ThisUser)
               Next
               Return t
            End If
            Return New List(Of clsUser)
         Catch ex As Exception
            Return New List(Of clsUser)
         End Try
      End Get
   End Property

   <JsonIgnore>
   <LiteDB.BsonIgnore>
   ReadOnly Property BackupJson() As String
      Get
         Try
            Dim a As New Chilkat.JsonArray
            a.EmitCompact = False
            For Each ThisUser In Items.Values
               ' Index -1 appends each user's own backup object to the end of the array; any
               ' failure makes the whole property return an empty string.
               a.AddObjectCopyAt(-1, ThisUser.BackupJson)
            Next
            Return a.Emit
         Catch
            Return ""
         End Try
      End Get
   End Property

   <JsonIgnore>
   <LiteDB.BsonIgnore>
   ReadOnly Property HasSystemAdminUser As Boolean
      Get
         Try
            For Each ThisUser In Items.Values
               ' This returns as soon as one administrator is found, and an empty collection
               ' yields False.
               If ThisUser.Rights.SystemAdministrator Then Return True
            Next
            Return False
         Catch
            Return False
         End Try
      End Get
   End Property

   Public Overrides Function ToString() As String
      Return JsonConvert.SerializeObject(Me, JsonSettings)
   End Function

End Class
