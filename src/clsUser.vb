Imports LiteDB
Imports Newtonsoft.Json
''' <summary>
''' A server user account. It is stored in LiteDB in the Users collection, keyed by _id, with
''' UserName unique. Authentication and AuthenticationExpires carry BsonIgnore and JsonIgnore, so
''' they live only in memory and start empty on every load.
''' </summary>
Public Class clsUser

#Region "Storage Properties"

    ''' <summary>
    ''' The id of the user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property _id As String = ""

    ''' <summary>
    ''' The name of the class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClassName As String = "User"

    ''' <summary>
    ''' Whether enabled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Enabled As Boolean = True

    ''' <summary>
    ''' The UserName 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserName As String = ""

    ''' <summary>
    ''' The Fullname 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Fullname As String = ""

    ''' <summary>
    ''' The Email
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Email As String = ""

    ''' <summary>
    ''' The salt
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore()> Public Property Salt As String = ""

    ''' <summary>
    ''' The new password
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NewPassword As String = ""

    ''' <summary>
    ''' Whether the password is hashed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PasswordHashed As Boolean

    ''' <summary>
    ''' Whether the user requires a password reset
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RequiresPasswordReset As Boolean

    ''' <summary>
    ''' Sets the solution for the organisation
    ''' </summary>
    ''' <param name="ForOrg">The Organisation</param>
    ''' <remarks></remarks>
    Public Sub SetSolution(ForOrg As clsSolution)
        ' This method never adds a duplicate, so adding the same solution twice leaves one entry.
        If Not SolutionIds.Contains(ForOrg._id) Then SolutionIds.Add(ForOrg._id)
    End Sub

    ''' <summary>
    ''' deletes the solution entry
    ''' </summary>
    ''' <param name="Id">The Primary Key of the item</param>
    ''' <returns>Success</returns>
    ''' <remarks></remarks>
    Public Function RemoveSolution(Id As String) As Boolean

        ' False means either that Id was not listed or that the removal threw.
        Try
            If SolutionIds.Contains(Id) Then
                SolutionIds.Remove(Id)
                Return True
            Else Return False
            End If

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The rights
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Rights As clsUserRights

    ''' <summary>
    ''' The solution Ids
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SolutionIds As List(Of String)

    ''' <summary>
    ''' Gets whether the user is a Administrator or SystemAdministrator or User
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property Level As String
        Get
            ' SystemAdministrator is tested first, so a user with both flags reports "Sys Admin".
            If Rights.SystemAdministrator Then Return "Sys Admin"
            If Rights.Administrator Then Return "Admin"
            Return "User"
        End Get
    End Property

    ''' <summary>
    ''' The Password. Setting it resets the authentication key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property Password As String
        Get
            Return strPassword
        End Get
        Set(value As String)
            ' Nothing or an empty string clears the password and flags the account as needing a
            ' reset.
            If Not String.IsNullOrEmpty(value) Then
                ' check passwords
                If value.Length < 5 OrElse value.Substring(0, 5) <> "4096:" Then
                    ' A value without the "4096:" prefix clears any pending reset. A value with
                    ' the prefix leaves RequiresPasswordReset as it was. Only a value with the
                    ' prefix is flagged as hashed.
                    RequiresPasswordReset = False
                    PasswordHashed = False
                Else
                    PasswordHashed = True
                End If
                strPassword = value
            Else
                strPassword = ""
                PasswordHashed = False
                RequiresPasswordReset = True
            End If
            ' Any password change, including clearing it, discards the cached hash input and the
            ' current key, so a new key has to be created.
            strAuthDataToHash = ""
            Authentication = ""
            ' Setting the expiry one hour in the past makes AuthKeyNeedsCreating and
            ' AuthDataToHash both treat the key as expired at once.
            AuthenticationExpires = Now.ToUniversalTime.AddHours(-1)
        End Set
    End Property


    ''' <summary>
    ''' The Authentication Key used for the Rest API. Requires a POST each request
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore> Public Property Authentication As String = ""

    ''' <summary>
    ''' The Authentication Expiration date and time in UTC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore> Public Property AuthenticationExpires As DateTime

    ''' <summary>
    ''' Password has JsonIgnore but not BsonIgnore. It is therefore stored in LiteDB, left out of
    ''' ToString, and written to JSON only by BackupJson.
    ''' </summary>
    Private strPassword As String = ""
    Private strAuthDataToHash As String = ""

    Public Sub New()
        ' Save updates by _id, so the fresh key given here makes a new user insert rather than
        ' overwrite.
        _id = TGlobals.UniqueKey
        ' These are created here so the access properties can read Rights and SolutionIds on a new
        ' user without null checks.
        Rights = New clsUserRights
        SolutionIds = New List(Of String)
    End Sub

    ''' <summary>
    ''' Determines whether the authentication key needs creating
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property AuthKeyNeedsCreating As Boolean
        Get
            ' A missing key, a passed expiry, or any error reading them all mean a new key is
            ' needed.
            Try
                If String.IsNullOrEmpty(Authentication) Then Return True
                If Now.ToUniversalTime > AuthenticationExpires Then
                    Return True
                Else Return False
                End If
            Catch
                Return True
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The Data to hash for a authentication key. Implements the salt
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property AuthDataToHash As String
        Get
            ' The hash input is rebuilt only when it is empty or expired. Otherwise the same
            ' string comes back, so a key derived from it stays the same until expiry.
            If strAuthDataToHash.Length = 0 Or Now.ToUniversalTime > AuthenticationExpires Then
                ' The parts are joined with no separator. For example, password "h" and user "bob"
                ' give "hbob" followed by the UTC time in yyyy-MM-ddTHH:mm:ss form.
                strAuthDataToHash = String.Format("{0}{1}{2:s}", Password, UserName, Now.ToUniversalTime)
                ' Each rebuild starts a new seven-day window. In this class, this is the only
                ' place that moves AuthenticationExpires forward.
                AuthenticationExpires = Now.ToUniversalTime.AddDays(7)
            End If
            Return strAuthDataToHash
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the user has access to the solution
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property HasAccessToSolution(ThisSolution As clsSolution) As Boolean
        Get
            ' Nothing never has access. A non-administrator with a non-empty SolutionIds list is
            ' limited to those ids, except that library solutions are open to every user.
            If ThisSolution IsNot Nothing Then
                If SolutionIds.Count > 0 And Rights.IsAdministrator = False And ThisSolution.IsLibrary = False Then
                    If SolutionIds.Contains(ThisSolution._id) Then Return True Else Return False
                Else Return True
                End If
            Else Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Indicates whether the user has access to all solutions
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property HasAccessToAllSolutions As Boolean
        Get
            ' An empty SolutionIds list means no restriction, not no access.
            If Rights.IsAdministrator Then Return True
            If SolutionIds.Count = 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the user has access to multiple solutions
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property HasAccessToMultipleSolutions As Boolean
        Get
            ' This is true for administrators, for an empty list, and for two or more ids. Exactly
            ' one id gives False.
            If Rights.IsAdministrator Then Return True
            If SolutionIds.Count = 0 Then Return True
            If SolutionIds.Count > 1 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the user has access to the solution
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasAccessToSolutionId(Id As String) As Boolean
        Get
            ' Same rule as HasAccessToSolution, but without the library exception, because only
            ' the id is known here.
            If SolutionIds.Count > 0 And Rights.IsAdministrator = False Then
                If SolutionIds.Contains(Id) Then Return True Else Return False
            Else Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Save the user
    ''' </summary>
    ''' <param name="MetaDataFile">The metadata file</param>
    ''' <returns>Success</returns>
    ''' <remarks></remarks>
    Public Function Save(MetaDataFile As String) As Boolean
        Try
            ' The database file is opened for this call only, and disposing it closes the file
            ' before the method returns.
            Using db As New LiteDatabase(MetaDataFile)
                Dim Users = db.GetCollection(Of clsUser)("Users", LiteDB.BsonAutoId.ObjectId)
                ' UserName is indexed as unique. Inserting or updating to a UserName another user
                ' already has throws, and Save then returns False.
                Users.EnsureIndex("UserName", True)
                ' Update returns False when no document has this _id, and only then is the user
                ' inserted.
                If Not Users.Update(Me) Then Users.Insert(Me)
                Return True
            End Using
        Catch
            TGlobals.SystemError("clsUser.Save", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the Newtonsoft attributes, so Salt, Password, Level and the authentication fields are
    ''' left out. NewPassword is not ignored and is included.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

#End Region

    ''' <summary>
    ''' Backup form of the user, built field by field. Unlike ToString, it includes Salt and
    ''' Password. It returns Nothing if any step throws.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> <LiteDB.BsonIgnore> Public ReadOnly Property BackupJson As Chilkat.JsonObject
        Get
            Try
                Dim Msg As New Chilkat.JsonObject
                Msg.EmitCompact = False
                Msg.AddStringAt(-1, "_id", _id)
                Msg.AddStringAt(-1, "ClassName", "User")
                Msg.AddBoolAt(-1, "Enabled", Enabled)
                Msg.AddStringAt(-1, "UserName", UserName)
                Msg.AddStringAt(-1, "Fullname", Fullname)
                Msg.AddStringAt(-1, "Email", Email)
                Msg.AddStringAt(-1, "Salt", Salt)
                Msg.AddBoolAt(-1, "PasswordHashed", PasswordHashed)
                Msg.AddBoolAt(-1, "RequiresPasswordReset", RequiresPasswordReset)
                Dim RightsJson As New Chilkat.JsonObject
                RightsJson.AddBoolAt(-1, "Administrator", Rights.Administrator)
                RightsJson.AddBoolAt(-1, "SystemAdministrator", Rights.SystemAdministrator)
                RightsJson.AddBoolAt(-1, "IsAdministrator", Rights.IsAdministrator)
                RightsJson.AddBoolAt(-1, "CanViewMessageSources", Rights.CanViewMessageSources)
                RightsJson.AddBoolAt(-1, "CanReprocess", Rights.CanReprocess)
                RightsJson.AddBoolAt(-1, "CanViewLogs", Rights.CanViewLogs)
                RightsJson.AddBoolAt(-1, "CanViewMessageStore", Rights.CanViewMessageStore)
                RightsJson.AddBoolAt(-1, "CanDeleteMessages", Rights.CanDeleteMessages)
                RightsJson.AddBoolAt(-1, "CanEditProperties", Rights.CanEditProperties)
                RightsJson.AddBoolAt(-1, "CanEditCustomActions", Rights.CanEditCustomActions)
                RightsJson.AddBoolAt(-1, "CanEditAnything", Rights.CanEditAnything)
                Msg.AddObjectCopyAt(-1, "Rights", RightsJson)
                Dim SolutionIdsJson As New Chilkat.JsonArray
                For Each ASolutionId In SolutionIds
                    SolutionIdsJson.AddStringAt(-1, ASolutionId)
                Next
                Msg.AddArrayCopyAt(-1, "SolutionIds", SolutionIdsJson)
                Msg.AddStringAt(-1, "Level", Level)
                Msg.AddStringAt(-1, "Password", Password)
                Return Msg
            Catch
                Return Nothing
            End Try
        End Get
    End Property


End Class
