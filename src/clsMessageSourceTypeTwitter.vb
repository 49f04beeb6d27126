' Reads recent tweets from the Twitter v2 API for a user timeline, a mentions feed or a search
' query, and builds the extract actions an automation applies to each tweet. LatestTweets picks
' TimeLineURL or SearchURL and calls TwitterRequest. It caches the returned tweet and user arrays,
' then CreateTweetsList joins each tweet to its author via FindUser. Paging values, the last error
' and the last HTTP status live on the instance and change with every request. TimeLineURL embeds
' UserID, which GetUserId fills from UserName.
Imports LiteDB
Imports Newtonsoft.Json

''' <summary>
''' Plain properties are settings that get serialized. Members marked JsonIgnore and BsonIgnore are
''' kept out of both JSON and LiteDB storage: paging state, errors, derived URLs and results.
''' </summary>
Public Class clsMessageSourceTypeTwitter

	Public Property UserName As String = ""
	Public Property UserID As String = ""
	Public Property UserFullName As String = ""
	''' <summary>
	''' FeedType 1 means mentions and 2 means search; any other value is treated as a timeline by
	''' FeedTypeText, LatestTweets and TimeLineURL.
	''' </summary>
	Public Property FeedType As Integer
	Public Property FeedSearchTerm As String = ""
	Public Property FeedResultType As Integer
	Public Property ExcludeRetweets As Boolean
	Public Property ExcludeReplies As Boolean
	Private strLastError As String = ""
	'Used as a local cache for the available tweets
	Private UsersArray As Chilkat.JsonArray
	''' <summary>
	''' Both arrays are replaced only when a response has results. After an empty result they keep
	''' the previous response's data.
	''' </summary>
	Private TweetsArray As Chilkat.JsonArray

	''' <summary>
	''' Status of the most recent request, set to 500 when TwitterRequest itself throws.
	''' </summary>
	Private intLastHttpStatus As Integer
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property FeedTypeText As String
		Get
			Select Case FeedType
				Case 1
					Return "Mentions"
				Case 2
					Return "Search"
				Case Else
					Return "Timeline"
			End Select
		End Get
	End Property
#Region "Twitter API Pagination"
	''' <summary>
	''' since_id is only added when NextToken is empty, so the URL builders never send both.
	''' </summary>
	<JsonIgnore> <BsonIgnore>
	Public Property SinceID As String = ""
	'To access more tweets
	<JsonIgnore> <BsonIgnore>
	Public Property NextToken As String = ""
	''' <summary>
	''' Passed unchanged as max_results; there is no range check here.
	''' </summary>
	<JsonIgnore> <BsonIgnore>
	Public Property MaxResults As Integer = 100

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property LastError As String
		Get
			Return strLastError
		End Get
	End Property
	'Tweets
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property LatestTweets As List(Of clsMessageSourceTweet)
		Get
			' Returns a list when tweets arrive and an empty list when result_count is 0. It
			' returns Nothing after a failed request, a missing meta object, a missing or empty
			' data array, or an exception, so callers can tell "nothing new" apart from failure.
			Try
				Dim strURL As String = ""
				Dim json As Chilkat.JsonObject = Nothing
				Dim meta As Chilkat.JsonObject = Nothing
				' Any FeedType except 2 uses the timeline URL, which picks mentions for 1 and
				' tweets otherwise.
				If FeedType <> 2 Then
					strURL = TimeLineURL
				Else
					strURL = SearchURL
				End If
				json = TwitterRequest(strURL)
				If json IsNot Nothing Then
					meta = json.ObjectOf("meta")
					If meta IsNot Nothing Then
						If meta.IntOf("result_count") > 0 Then
							UsersArray = json.ArrayOf("includes.users")
							TweetsArray = json.ArrayOf("data")
							' NextToken is rewritten on every outcome. The next call pages forward
							' only if this response had next_token; otherwise it is cleared and
							' the next URL uses SinceID.
							If meta.HasMember("next_token") Then
								NextToken = meta.StringOf("next_token")
							Else
								NextToken = ""
							End If
							If TweetsArray IsNot Nothing AndAlso TweetsArray.Size > 0 Then
								Return CreateTweetsList()
							End If
						Else
							'No results
							NextToken = ""
							Return New List(Of clsMessageSourceTweet)
						End If
					Else
						NextToken = ""
					End If
				Else
					NextToken = ""
				End If
				Return Nothing
			Catch ex As Exception
				strLastError = String.Format("{0} From LatestTweets", Err.Description)
				Return Nothing
			End Try
		End Get
	End Property
	Private Function CreateTweetsList() As List(Of clsMessageSourceTweet)
		Try
			Dim l As New List(Of clsMessageSourceTweet)
			' Null entries in data are skipped, so the list can be shorter than the array.
			For i = 0 To TweetsArray.Size - 1
				Dim tweet = TweetsArray.ObjectAt(i)
				If tweet IsNot Nothing Then
					Dim ts As New clsMessageSourceTweet
					ts.author_id = tweet.StringOf("author_id")
					ts.text = tweet.StringOf("text")
					ts.created_at = DateFromString(tweet.StringOf("created_at"))
					ts.id = tweet.StringOf("id")
					ts.lang = tweet.StringOf("lang")
					' Author details come from includes.users matched on author_id; with no match,
					' name and username stay Nothing.
					Dim usr = FindUser(ts.author_id)
					If usr IsNot Nothing Then
						Call usr.StringOf("username")
						ts.name = usr.StringOf("name")
						ts.username = usr.StringOf("username")
					End If
					l.Add(ts)
				End If
			Next
			Return l
		Catch ex As Exception
			strLastError = String.Format("{0} From CreateTweetsList", Err.Description)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Linear search of the cached users where the first matching id wins. It returns Nothing when
	''' there is no cache, no match, or an exception.
	''' </summary>
	Private Function FindUser(Id As String) As Chilkat.JsonObject
		Try
			If UsersArray Is Nothing Then Return Nothing
			For i = 0 To UsersArray.Size - 1
				Dim row = UsersArray.ObjectAt(i)
				If row IsNot Nothing Then
					If row.StringOf("id") = Id Then
						Return row
					End If
				End If
			Next
			Return Nothing
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property TimeLineURL As String
		Get


			' With FeedType 1, UserID "42" and MaxResults 100, the path is users/42/mentions and
			' the query ends in max_results=100; any other FeedType gives users/42/tweets.
			Dim strURL As String = String.Format("https://api.twitter.com/2/users/{0}/{1}?tweet.fields=created_at,geo,lang&expansions=author_id,geo.place_id&place.fields=country,country_code,full_name,id,name&user.fields=created_at&max_results={2}", UserID, IIf(FeedType = 1, "mentions", "tweets"), MaxResults)
			If NextToken.Length > 0 Then
				strURL += String.Format("&pagination_token={0}", NextToken)
			Else
				If SinceID.Length > 0 Then
					strURL += String.Format("&since_id={0}", SinceID)
				End If
			End If
			Return strURL
		End Get
	End Property
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property SearchURL As String
		Get
			' The exclusions are query operators added before encoding. For example, "cats" with
			' both flags becomes "cats -is:retweet -is:reply" and is encoded as one query value.
			Dim strTerm As String = FeedSearchTerm.Trim()
			If ExcludeRetweets Then strTerm += " -is:retweet"
			If ExcludeReplies Then strTerm += " -is:reply"
			Dim strURL As String = String.Format("https://api.twitter.com/2/tweets/search/recent?query={0}&tweet.fields=created_at,geo,lang&expansions=author_id,geo.place_id&place.fields=country,country_code,full_name,id,name&user.fields=created_at&max_results={1}", URLDataEncode(strTerm), MaxResults)
			If NextToken.Length > 0 Then
				strURL += String.Format("&pagination_token={0}", NextToken)
			Else
				If SinceID.Length > 0 Then
					strURL += String.Format("&since_id={0}", SinceID)
				End If
			End If
			Return strURL
		End Get
	End Property
	''' <summary>
	''' Clears LastError first so it only describes this request. The parsed body is returned only
	''' when it has no "errors" member. Otherwise it returns Nothing, with each error's message (or
	''' detail, when message is empty) joined by spaces into LastError.
	''' </summary>
	Private Function TwitterRequest(URL As String) As Chilkat.JsonObject
		Try
			strLastError = ""
			Dim http As New clsHttpRest
			Dim json As Chilkat.JsonObject = http.GetJsonObject(URL, TGlobals.LocalSettings.TwitterAppBearerToken)
			intLastHttpStatus = http.LastStatus
			If json IsNot Nothing Then
				If json.HasMember("errors") Then
					Dim errs = json.ArrayOf("errors")
					If errs.Size > 0 Then
						Dim strTemp As String
						Dim sb As New Text.StringBuilder
						For i = 0 To errs.Size - 1
							Dim errItem = errs.ObjectAt(i)
							If errItem IsNot Nothing Then
								strTemp = errItem.StringOf("message")
								If String.IsNullOrEmpty(strTemp) Then
									strTemp = errItem.StringOf("detail")
								End If
								If Not String.IsNullOrEmpty(strTemp) Then
									If sb.Length > 0 Then sb.Append(" ")
									sb.Append(strTemp)
								End If
							End If
						Next
						strLastError = sb.ToString()
					End If
					Return Nothing
				Else
					Return json
				End If
			Else
				' With no parsed JSON and a failed status, LastError takes the HTTP error. If the
				' body is JSON with a "reason" member, that reason replaces it, and
				' "client-not-enrolled" becomes a readable access message.
				If Not http.LastStatusSuccess Then
					intLastHttpStatus = http.LastStatus
					strLastError = http.LastError
					If Not String.IsNullOrEmpty(http.LastResult) Then
						If http.LastResult.IsJson Then
							Dim respJson As New Chilkat.JsonObject
							If respJson.Load(http.LastResult) Then
								If respJson.HasMember("reason") Then
									strLastError = respJson.StringOf("reason")
									If strLastError = "client-not-enrolled" Then
										strLastError = "You do not have access to the endpoint. You cannot read timelines or search using a free account."
									End If
								End If
							End If
						End If
					End If
				End If
			End If
			Return Nothing
		Catch ex As Exception
			strLastError = String.Format("{0} From TwitterRequest", Err.Description)
			' An exception is reported as status 500 even though no response with that status may
			' have arrived.
			intLastHttpStatus = 500
			Return Nothing
		End Try
	End Function
#End Region
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property LastHTTPStatus As Integer
		Get
			Return intLastHttpStatus
		End Get
	End Property
	Public Function GetUserId() As Boolean
		Try
			' A leading "@" is stripped, so "@name" and "name" look up the same account. Only the
			' first data entry supplies UserID and UserFullName.
			Dim json As Chilkat.JsonObject = TwitterRequest(String.Format("https://api.twitter.com/2/users/by?usernames={0}", URLDataEncode(UserName.TrimStartIfEqualTo("@"))))
			If json IsNot Nothing Then
				UserID = json.StringOf("data[0].id")
				UserFullName = json.StringOf("data[0].name")
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			strLastError = String.Format("Unable to find UserID for {0}: {1}", UserName, Err.Description)
			Return False
		End Try
	End Function
	''' <summary>
	''' Example record with the same keys that clsMessageSourceTweet serializes, shown as helper
	''' text.
	''' </summary>
	Private ReadOnly Property SampleJson As String
		Get
			Return "{
  ""author_id"":  ""1234567890"",
  ""created_at"": ""2021-11-24T09:21:05+00:00"",
  ""id"": ""1463437507513798656"",
  ""text"": ""Sample tweet text"",
  ""lang"": ""en"",
  ""name"": ""Sample Company"",
  ""username"": ""SampleCompany""
}"
		End Get
	End Property
	''' <summary>
	''' Appends a comment and one extract action per tweet record property. Each action reads a
	''' top-level key with the same name, matching the JSON that clsMessageSourceTweet.ToString
	''' produces.
	''' </summary>
	Public Sub CreateTwitterExtractedFields(ThisAutomation As clsAutomation)
		DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = "Extract Tweet Data"

		Dim fldAuthorId = TwitterExtractedField(ThisAutomation, "author_id")
		fldAuthorId.HelperMessage = SampleJson
		Dim fldCreatedAt = TwitterExtractedField(ThisAutomation, "created_at")
		Dim fldID = TwitterExtractedField(ThisAutomation, "id")
		Dim fldText = TwitterExtractedField(ThisAutomation, "text")
		Dim fldLang = TwitterExtractedField(ThisAutomation, "lang")
		Dim fldName = TwitterExtractedField(ThisAutomation, "name")
		Dim fldUserName = TwitterExtractedField(ThisAutomation, "username")

	End Sub
	''' <summary>
	''' The JSON key, action name and inserted field name are all the same string.
	''' </summary>
	Private Function TwitterExtractedField(ThisAutomation As clsAutomation, ExtractFrom As String, Optional IsDate As Boolean = False) As clsActionExtractField
		Try
			Dim action = DirectCast(ThisAutomation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
			action.Name = ExtractFrom
			action.ExtractJson = True
			action.ExtractJsonPath = ExtractFrom
			action.InsertFieldName = ExtractFrom
			If IsDate Then
				action.FieldType = ExtractFieldType.TypeDateTime
			End If
			Return action
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
End Class
''' <summary>
''' Flat tweet record built by CreateTweetsList.
''' </summary>
Public Class clsMessageSourceTweet
	Public Property author_id As String
	Public Property created_at As DateTime
	Public Property id As String
	Public Property text As String
	Public Property lang As String
	Public Property name As String
	Public Property username As String
	Public Overrides Function ToString() As String
		' Property names become the JSON keys, which are the paths the tweet extract actions read.
		Return JsonConvert.SerializeObject(Me, Formatting.Indented)
	End Function
End Class
