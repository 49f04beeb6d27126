' Carries the result of an automation run and reshapes its return value before it goes into an
' HTTP response. PreProcessForHTTPResponse picks a size limit from the gateway flags, then treats
' AutomationReturnValue as JSON, HTML, markdown, a local file path or plain text and rewrites the
' value, content type and FileName to match. A local file, or a stored file named by a JSON link,
' is inlined as compressed base64 for a gateway; for a link and a direct caller, the bytes go into
' FileContent instead. FileContent is excluded from JSON, so ToString never carries the raw bytes.
Imports Newtonsoft.Json
Imports System.IO

Public Class clsQueuedMessageCompleteRunWithResults
    Public Property MessageStoreId As String
    Public Property MessageSourceId As String = ""
    Public Property IncomingUid As String = ""
    Public Property AutomationId As String = ""
    Public Property AutomationSuccess As Boolean
    Public Property AutomationError As String = ""
    Public Property AutomationReturnValue As String = ""
    Public Property AutomationReturnValueContentType As String = ""
    Public Property FileName As String = ""
    Public Property AutomationLog As List(Of clsMessageLogLine)
    Public Property ExecutionTime As Long
    ''' <summary>
    ''' Set only when a direct caller resolves a store file link, so the bytes travel apart from the
    ''' serialised object.
    ''' </summary>
    <JsonIgnore>
    Public Property FileContent As Byte()

    ''' <summary>
    ''' Mutates the return value, content type, FileName and FileContent in place; any exception
    ''' goes to SystemError.
    ''' </summary>
    Public Sub PreProcessForHTTPResponse(IsGateway As Boolean, ConnectedGatewayIsNew As Boolean, IsWebForm As Boolean, Accepts As String)
        Try
            Dim fileOK As Boolean
            Dim maxLength As Long
            ' A direct caller allows files up to 25,000,000 bytes and a new gateway up to
            ' 5,000,000. An older gateway leaves fileOK False and maxLength 0, so both file
            ' branches below are skipped.
            If Not IsGateway Then
                fileOK = True
                maxLength = 25000000
            ElseIf ConnectedGatewayIsNew Then
                maxLength = 5000000
                fileOK = True
            End If

            If Not String.IsNullOrEmpty(Me.AutomationReturnValue) Then
                Dim isJson As Boolean = Me.AutomationReturnValue.IsJson
                Dim isHtml As Boolean
                ' JSON wins over HTML: HTML is only tested when IsJson is false, and JSON gets the
                ' application/json content type at once.
                If Not isJson Then isHtml = Me.AutomationReturnValue.IsHtml Else Me.AutomationReturnValueContentType = "application/json"
                If Not isHtml And Not isJson Then
                    Dim doesExist As Boolean = Me.AutomationReturnValue.ContainsMarkDown
                    Dim markDownToHTML As New clsMarkDownToHTML

                    If doesExist Then
                        'Convert from MarkDown to HTML
                        If String.IsNullOrEmpty(Accepts) Or Accepts.ContainsCaseInsensitive("html") Then
                            Me.AutomationReturnValue = markDownToHTML.HTMLFromMarkDown(Me.AutomationReturnValue, True, True, IsWebForm)
                            Me.AutomationReturnValueContentType = "text/html"
                        End If

                    ElseIf Not Me.AutomationReturnValueIsFile Then
                        If IsWebForm Then
                            Me.AutomationReturnValue = markDownToHTML.HTMLEncode(Me.AutomationReturnValue)
                            Me.AutomationReturnValueContentType = "text/html"
                        End If
                    Else
                        'Dependent on content type and size restrictions as to whether we return or not a full file path
                        If fileOK AndAlso Me.AutomationSuccess AndAlso Me.AutomationReturnValue.Trim.CheckFileExists Then
                            Dim path = Me.AutomationReturnValue.Trim
                            ' An oversized file replaces the return value with a too-large message
                            ' built from NameFromPath, and the content type is left unchanged.
                            If path.GetFileLen() > maxLength Then
                                Me.AutomationReturnValue = String.Format("{0} is too large",
                                    path.NameFromPath)
                            Else
                                Me.FileName = path.NameFromPath
                                Me.AutomationReturnValueContentType = path.ContentTypeForFile
                                ' A gateway receives the file body as compressed base64 in the
                                ' return value; a direct caller keeps the path text alongside
                                ' FileName and the content type.
                                If IsGateway Then Me.AutomationReturnValue = path.ReadFileToBase64Compressed()
                            End If
                        End If
                    End If

                Else        'html or json
                    Try

                        If isJson And fileOK Then
                            'Check to see if it is a clsActionBuiltInStoreFileLink object
                            If Me.AutomationReturnValue.Contains("""DatabaseName"":") And Me.AutomationReturnValue.Contains("""CollectionName"":") Then
                                Dim qsl As clsActionBuiltInStoreFileLink = JsonConvert.DeserializeObject(Of clsActionBuiltInStoreFileLink)(Me.AutomationReturnValue)
                                If qsl IsNot Nothing Then
                                    'Get the file
                                    Dim ss As New clsServerBuiltInStoreData(Nothing)
                                    Dim req As New clsActionBuiltInStoreFiles
                                    req.DatabaseName = qsl.DatabaseName
                                    req.CollectionName = qsl.CollectionName
                                    req.Password = qsl.Password
                                    req.Operation = "GetBinary"
                                    req.StorePath = qsl.Id

                                    Dim fileResult = ss.BuiltInStoreFiles(req, False)

                                    If fileResult IsNot Nothing Then
                                        If fileResult.Success Then
                                            ' The same maxLength applies, so a 6,000,000 byte file
                                            ' reaches a direct caller but is reported as too large
                                            ' to a new gateway.
                                            If fileResult.FileContent.Length > maxLength Then
                                                Me.AutomationReturnValue = String.Format("{0} is too large", qsl.FileName)
                                                Me.AutomationReturnValueContentType = "text/plain"
                                            Else
                                                Me.FileName = qsl.FileName
                                                Me.AutomationReturnValueContentType = qsl.FileName.ContentTypeForFile
                                                If IsGateway Then
                                                    Me.AutomationReturnValue = fileResult.FileContent.ByteArrayToBase64Compressed()
                                                Else
                                                    Me.FileContent = fileResult.FileContent
                                                End If
                                            End If
                                        Else
                                            Me.AutomationReturnValue = fileResult.ErrorMessage
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch
                    End Try
                End If


            End If
        Catch
            SystemError("clsQueuedMessageCompleteRunWithResults.PreProcessForHTTPResponse")
        End Try
    End Sub
    <JsonIgnore>
    Private ReadOnly Property AutomationReturnValueIsFile As Boolean
        Get
            Try
                ' A value counts as a file only if it is 8 to 263 characters long, contains both
                ' ":\" and a dot, and CheckFileExists confirms it after trimming; for example
                ' C:\a\b.txt, 10 characters, qualifies if present.
                If Not String.IsNullOrEmpty(Me.AutomationReturnValue) AndAlso Me.AutomationReturnValue.Length > 7 And Me.AutomationReturnValue.Length < 264 Then
                    If Me.AutomationReturnValue.Contains(":\") And Me.AutomationReturnValue.Contains(".") Then
                        Return Me.AutomationReturnValue.Trim.CheckFileExists
                    End If
                End If

                Return False
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses JsonSettings; FileContent and the private file check are skipped through JsonIgnore.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
