' Wraps several remote HTTP services behind shared functions: a JSON API reached with a bearer
' token, a form-post API whose XML replies are returned as JSON text, and two plain file-upload
' endpoints. Each call reads its base URL and credentials from appSettings, builds a new RestSharp
' request, runs it synchronously, and reads reply fields through late binding on Newtonsoft
' objects, which needs Option Strict Off. JSON replies pass through BlankEmptyArrays before they
' are parsed. The parameters chain the token calls: GetAccessToken gives the token for
' GetDataPool, whose id and token feed CreateDocument, whose upload URL and MD5 feed
' UploadDocument. Every public function catches all exceptions and returns an empty string, False
' or an empty model instead of throwing.
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Xml
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

Namespace AICloud
    ''' <summary>
    ''' Every function is Shared and builds its own RestClient per call, so calls keep no state
    ''' between them and can run in any order their arguments allow.
    ''' </summary>
    Public Class AICloudAPI

        Public Sh As Object

        ''' <summary>
        ''' Posts the configured username and password as a JSON body to a store URL derived from
        ''' the base URL setting and strProvider, and returns the access_token field of the reply,
        ''' or the empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function UploadFileStack(ByVal strProvider As String, ByVal fileName As String) As String
            Try
                Dim filestackBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("FilestackAPIUrl")
                Dim filestackUser As String = Configuration.ConfigurationSettings.AppSettings("FSUsername")
                Dim filestackPass As String = Configuration.ConfigurationSettings.AppSettings("FSPassword")

                ' strProvider is wrapped in braces between /store/ and a fixed handle segment, and
                ' a fixed key query follows, so for provider X the path ends in
                ' /store/{X}/{HANDLE}.
                filestackBaseUrl = filestackBaseUrl & "/store/{" & strProvider & "}/{HANDLE}" & "?key={FILESTACK_API_KEY}"

                Dim Client As RestClient = New RestClient(filestackBaseUrl)
                Dim request As RestRequest

                request = New RestRequest(Method.POST)

                request.AddHeader("postman-token", "20dba26c-cd03-b5ac-90d8-85e44eebe346")
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("content-type", "application/json")
                ' The body is built by string concatenation with no escaping, so the credentials
                ' must not contain quote or backslash characters for the body to stay valid JSON.
                request.AddParameter("application/json", "{" & vbLf & "	""username"": """ & filestackUser & """," & vbLf & "	""password"": """ & filestackPass & """" & vbLf & "}", ParameterType.RequestBody)

                ' A string value "[]" and a bare [] outside strings both become "". Brackets
                ' inside other text are left alone. For example, {"tags":[],"name":"[]"}
                ' becomes {"tags":"","name":""}. Empty arrays therefore come back as empty
                ' strings, not arrays.
                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(Client.Execute(request).Content))

                Dim accessToken As String = ""

                ' DeserializeObject gives Nothing for an empty reply, leaving the token empty. If
                ' the reply lacks access_token, the indexer yields Nothing, ToString then throws,
                ' and the Catch turns that into the empty string.
                If Not serviceRes Is Nothing Then
                    accessToken = serviceRes("access_token")
                End If

                Return accessToken.ToString
            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Rewrites a JSON text so that empty arrays become empty strings; a Nothing content makes
        ''' Regex.Replace throw, which each caller's Catch absorbs.
        ''' </summary>
        Private Shared Function BlankEmptyArrays(ByVal content As String) As String
            ' The first alternative consumes a whole quoted string, escapes included, so brackets
            ' inside strings never reach the second alternative. A matched string is kept unless
            ' it is exactly "[]", and every bare [] becomes a pair of quotes. For example
            ' ["[]x",[]] turns into ["[]x",""]: the outer brackets are not adjacent, the string is
            ' kept, and only the inner empty array is replaced.
            Return Text.RegularExpressions.Regex.Replace(content, "(""(?:[^""\\]|\\.)*"")|\[\]",
                                 Function(m) If(m.Groups(1).Success AndAlso m.Value <> """[]""", m.Value, """"""))
        End Function


        ''' <summary>
        ''' Sends the local file at fileName as the multipart form field named file to a fixed
        ''' endpoint; any exception while building or sending the request yields False.
        ''' </summary>
        Public Shared Function SaveFileOnServer(ByVal fileName As String) As Boolean
            Try
                Dim Client As RestSharp.RestClient = New RestSharp.RestClient("http://www.fileupload.example/Savefile")
                ' A value of -1 lifts the time limit, so a slow upload waits instead of failing.
                Client.Timeout = -1
                Dim request As RestSharp.RestRequest = New RestSharp.RestRequest(Method.POST)
                request.AddFile("file", fileName)
                request.AlwaysMultipartFormData = True
                Dim response As IRestResponse = Client.Execute(request)
                ' True only when the server accepted the upload with a success status.
                Return response.IsSuccessful
            Catch ex As Exception

            End Try

            Return False
        End Function

        ''' <summary>
        ''' Exchanges the username and password settings for a bearer token by posting them to
        ''' auth/get-token/; that token is the token argument of GetDataPool, CreateDocument,
        ''' GetDocURL, GetAllDocuments and GetAllTrainingSets.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetAccessToken() As String

            Try
                Dim glyntBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("GlyntAPIUrl")
                Dim glyntUser As String = Configuration.ConfigurationSettings.AppSettings("GlyntUsername")
                Dim glyntPass As String = Configuration.ConfigurationSettings.AppSettings("GlyntPassword")

                ' Paths are appended with no separator, so the base URL setting must end with a
                ' slash.
                glyntBaseUrl = glyntBaseUrl & "auth/get-token/"

                Dim Client As RestClient = New RestClient(glyntBaseUrl)
                Dim request As RestRequest

                request = New RestRequest(Method.POST)

                request.AddHeader("postman-token", "20dba26c-cd03-b5ac-90d8-85e44eebe346")
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("content-type", "application/json")
                request.AddParameter("application/json", "{" & vbLf & "	""username"": """ & glyntUser & """," & vbLf & "	""password"": """ & glyntPass & """" & vbLf & "}", ParameterType.RequestBody)

                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(Client.Execute(request).Content))

                Dim accessToken As String = ""

                If Not serviceRes Is Nothing Then
                    accessToken = serviceRes("access_token")
                End If

                Return accessToken.ToString
            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Lists data pools with the bearer token and returns the id of the first entry in results,
        ''' or the empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetDataPool(token As String) As String
            Try
                Dim glyntBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("GlyntAPIUrl")
                glyntBaseUrl = glyntBaseUrl & "data-pools"

                Dim Client As RestClient = New RestClient(glyntBaseUrl)
                Dim request As RestRequest

                request = New RestRequest(Method.GET)

                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " & token)

                Dim jsonResponse As IRestResponse = Client.Execute(request)

                Dim strDataPool As String = ""


                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(jsonResponse.Content))

                If Not serviceRes Is Nothing Then
                    If Not serviceRes("results") Is Nothing Then
                        ' results is turned back into text, blanked again and parsed again only to
                        ' read the first element's id. An empty list was already made an empty
                        ' string by the first blanking; that parses to Nothing, indexing it
                        ' throws, and the method returns the empty string.
                        strDataPool = JsonConvert.DeserializeObject(BlankEmptyArrays(serviceRes("results").ToString))(0)("id")
                    End If
                End If

                Return strDataPool
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Registers a new document in the given data pool and returns a GlyntDocModel with the id,
        ''' MD5 and the access and upload URLs from the reply. It never returns Nothing: after a
        ''' failure or exception the model comes back with its properties unset. UploadDocument then
        ''' sends the same Md5Str and ContentType with the file.
        ''' </summary>
        <Obsolete>
        Public Shared Function CreateDocument(ByVal Token As String, _
                                              ByVal DataPoolId As String, _
                                              ByVal Md5Str As String, _
                                              ByVal ContentType As String) As GlyntDocModel

            Dim objGlyntDoc As New GlyntDocModel

            Try
                Dim glyntBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("GlyntAPIUrl")
                glyntBaseUrl = glyntBaseUrl & "data-pools/" & DataPoolId & "/documents/"

                Dim Client As RestClient = New RestClient(glyntBaseUrl)
                Dim request As RestRequest = New RestRequest(Method.POST)

                request.AddHeader("Postman-Token", "ad1820b2-ce1b-4af5-b34b-6e5bb61b48f4")
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Content-Type", "application/json")
                request.AddHeader("Authorization", "Bearer " & Token)

                ' The label is DK plus the current tick count, for example "DK
                ' 638000000000000000", so two calls within the same tick produce the same label.
                Dim random As String = "DK " & DateTime.Now.Ticks.ToString
                request.AddParameter("application/json", "{" & vbLf & "	""label"": """ & random & """," & vbLf & "	""content_type"": """ & ContentType & """," & vbLf & "	""tags"":[""dk""]," & vbLf & "	""content_md5"": """ & Md5Str & """" & vbLf & "}", ParameterType.RequestBody)

                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(Client.Execute(request).Content))

                If Not serviceRes Is Nothing Then
                    ' A missing key leaves that property Nothing instead of throwing, because
                    ' converting a Nothing token to String gives Nothing.
                    objGlyntDoc.Id = serviceRes("id")
                    objGlyntDoc.content_md5 = serviceRes("content_md5")
                    objGlyntDoc.file_access_url = serviceRes("file_access_url")
                    objGlyntDoc.file_upload_url = serviceRes("file_upload_url")
                End If

                Return objGlyntDoc
            Catch ex As Exception
                Return objGlyntDoc
            End Try
        End Function

        ''' <summary>
        ''' PUTs the bytes of a local file to the upload URL returned by CreateDocument and returns
        ''' the name of the response status code, such as OK for 200; any exception gives the empty
        ''' string.
        ''' </summary>
        Public Shared Function UploadDocument(ByVal file_upload_url As String, _
                                              ByVal Md5Str As String, _
                                              ByVal file As String,
                                              ByVal ContentType As String,
                                              ByVal ext As String) As String
            Try
                Dim Client As RestClient = New RestClient(file_upload_url)
                Dim request As RestRequest = New RestRequest(Method.PUT)

                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "s3.amazonaws.com")
                request.AddHeader("Postman-Token", "40fecbb4-6b22-4de4-8c82-a25fad1ec7e7,86b86546-69b5-44f8-b715-dc5425038b0b")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                ' In HTTP, Content-MD5 carries the base64 MD5 digest of the body, so Md5Str must
                ' be computed over exactly the bytes read below.
                request.AddHeader("content-md5", Md5Str)
                request.AddHeader("Content-Type", ContentType)
                ' ext must contain a dot, and the part after the first dot is used: ".pdf" gives
                ' pdf and ".tar.gz" gives tar, while "pdf" alone throws IndexOutOfRangeException
                ' and the method returns the empty string.
                request.AddHeader("Content-Disposition", String.Format("file; filename=""{0}""; documentid={1}; fileExtension=""{2}""", System.IO.Path.GetFileNameWithoutExtension(file), 123, ext.Split("."c)(1)))

                ' The whole file is loaded into memory and sent as the raw body, typed with
                ' ContentType.
                Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(file)
                request.AddParameter(ContentType, fileBytes, ParameterType.RequestBody)

                Return Client.Execute(request).StatusCode.ToString
            Catch ex As Exception

            End Try
            Return ""
        End Function


#Region "Classes"
        Public Class BrileVanAI_result
            Public status As String
            Public message As String
            Public document_id As String
        End Class
#End Region

#Region "BrileVan AI Functions"

        ''' <summary>
        ''' Posts api_key and group_id as form parameters to the workflow endpoint and returns the
        ''' XML reply as JSON text; a reply that is not well-formed XML makes XDocument.Parse throw,
        ''' giving the empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetBrileVanAIWorkflows(ByVal GroupID As String) As String
            Try
                Dim brileVanAIXAPIKey As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIKey")

                Dim brileVanAIBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIUrl")

                brileVanAIBaseUrl = brileVanAIBaseUrl & "workflow"
                Dim Client As RestClient = New RestClient(brileVanAIBaseUrl)

                Dim request As RestRequest = New RestRequest(Method.POST)
                request.AddParameter("api_key", brileVanAIXAPIKey)
                request.AddParameter("group_id", GroupID)
                Dim xml = XDocument.Parse(Client.Execute(request).Content)
                ' SerializeXNode keeps the root element as the top property, so
                ' <xml><id>5</id></xml> becomes {"xml":{"id":"5"}}, with leaf values as strings.
                Dim jsonString As String = JsonConvert.SerializeXNode(xml)

                Return jsonString

            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Asks for a workflow's documents with items_per_page fixed at 50, optionally filtered by
        ''' status, and returns the XML reply as JSON text.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetBrileVanAIDocuments(ByVal WorkflowID As String, _
                                                   ByVal strStatus As String) As String
            Try
                Dim brileVanAIXAPIKey As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIKey")

                Dim brileVanAIBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIUrl")

                brileVanAIBaseUrl = brileVanAIBaseUrl & "documents"
                Dim Client As RestClient = New RestClient(brileVanAIBaseUrl)

                Dim request As RestRequest = New RestRequest(Method.POST)
                request.AddParameter("api_key", brileVanAIXAPIKey)
                request.AddParameter("workflow_id", WorkflowID)
                request.AddParameter("items_per_page", "50")
                ' In Visual Basic a Nothing string compares equal to "", so both Nothing and an
                ' empty status leave out the filter.
                If strStatus <> "" Then
                    request.AddParameter("document_status", strStatus)
                End If

                Dim xml = XDocument.Parse(Client.Execute(request).Content)
                Dim jsonString As String = JsonConvert.SerializeXNode(xml)

                Return jsonString

            Catch ex As Exception

            End Try

            Return ""
        End Function

        'Uploading the document in AI
        <Obsolete>
        Public Shared Function BrileVanAIUploadDocument(ByVal File_Name As String, ByVal WorkflowID As String) As String
            ' Uploads File_Name as the userfile form field together with the workflow id and
            ' returns the document_id from the XML reply.
            Try
                Dim brileVanAIXAPIKey As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIKey")
                Dim brileVanAIBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIUrl")
                Dim brileVanAIUser As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIUsername")
                Dim brileVanAIPass As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIPassword")

                brileVanAIBaseUrl = brileVanAIBaseUrl & "documents/upload"
                Dim Client As RestClient = New RestClient(brileVanAIBaseUrl)
                Dim request As RestRequest = New RestRequest(Method.POST)

                request.AddParameter("api_key", brileVanAIXAPIKey)
                request.AddParameter("workflow_id", WorkflowID)
                request.AddParameter("after_api_download_status", "BrileVan Download")
                request.AddFile("userfile", File_Name)

                Dim strID As String = ""
                Dim xml = XDocument.Parse(Client.Execute(request).Content)
                Dim jsonString As String = JsonConvert.SerializeXNode(xml)

                Dim jsonObj As JObject = JObject.Parse(jsonString)

                If Not jsonObj Is Nothing Then
                    ' The path assumes the reply's root element is named xml. If the root has
                    ' another name, the first SelectToken yields Nothing, the chained call throws,
                    ' and the result is the empty string; if only document_id is missing, Nothing
                    ' is returned.
                    strID = jsonObj.SelectToken("xml").SelectToken("document_id")
                End If

                Return strID

            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Asks for the document UI of DocumentID with the index, qa, reject, output and save
        ''' buttons, and returns the XML reply as JSON text.
        ''' </summary>
        <Obsolete>
        Public Shared Function BrileVanAIIndexDocument(DocumentID As String, nextDocID As String) As String
            Try
                Dim brileVanAIXAPIKey As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIKey")
                Dim brileVanAIBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("BrileVanAIAPIUrl")

                brileVanAIBaseUrl = brileVanAIBaseUrl & "documents/ui"
                Dim Client As RestClient = New RestClient(brileVanAIBaseUrl)
                Dim request As RestRequest = New RestRequest(Method.POST)

                request.AddParameter("api_key", brileVanAIXAPIKey)
                request.AddParameter("document_id", DocumentID)
                request.AddParameter("buttons", "index,qa,reject,output,save")

                Dim xml = XDocument.Parse(Client.Execute(request).Content)
                Dim jsonString As String = JsonConvert.SerializeXNode(xml)

                Dim jsonObj As JObject = JObject.Parse(jsonString)

                Return jsonString

            Catch ex As Exception

            End Try

            Return ""
        End Function
#End Region


#Region "Glynt AI API"
        ''' <summary>
        ''' Returns file_temp_url from a document's file resource in the data pool. A missing field
        ''' makes ToString throw on Nothing, and an empty reply leaves docURL empty, so both give
        ''' the empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetDocURL(ByVal fDocID As String, ByVal DataPoolId As String, token As String) As String
            Try
                Dim glyntBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("GlyntAPIUrl")

                glyntBaseUrl = glyntBaseUrl & "data-pools/" & DataPoolId & "/documents/" & fDocID & "/file/"
                Dim Client As RestClient = New RestClient(glyntBaseUrl)
                Dim request As RestRequest

                request = New RestRequest(Method.GET)

                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " & token)

                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(Client.Execute(request).Content))

                Dim docURL As String = ""

                If Not serviceRes Is Nothing Then
                    docURL = serviceRes("file_temp_url")
                End If

                Return docURL.ToString
            Catch ex As Exception

            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Returns the raw body of one page of up to 50 documents starting at offset 0.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetAllDocuments(ByVal DataPoolId As String, token As String) As String
            Try
                Dim glyntBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("GlyntAPIUrl")

                glyntBaseUrl = glyntBaseUrl & "data-pools/" & DataPoolId & "/documents/?limit=50&offset=0"
                Dim Client As RestClient = New RestClient(glyntBaseUrl)
                Dim request As RestRequest

                request = New RestRequest(Method.GET)

                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " & token)

                Dim jsonResponse As IRestResponse = Client.Execute(request)

                Dim strDataPool As String = ""


                ' The parse here acts as a check: a body that is not JSON throws, and the method
                ' returns the empty string. The text that is returned is the untouched content, so
                ' its empty arrays stay arrays.
                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(jsonResponse.Content))

                If Not serviceRes Is Nothing Then
                    strDataPool = serviceRes("response")
                End If

                Return jsonResponse.Content
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns the raw training-sets listing of the data pool; as in GetAllDocuments, a body
        ''' that fails to parse as JSON gives the empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetAllTrainingSets(ByVal DataPoolId As String, token As String) As String
            Try
                Dim glyntBaseUrl As String = Configuration.ConfigurationSettings.AppSettings("GlyntAPIUrl")
                glyntBaseUrl = glyntBaseUrl & "data-pools/" & DataPoolId & "/training-sets/"

                Dim Client As RestClient = New RestClient(glyntBaseUrl)
                Dim request As RestRequest

                request = New RestRequest(Method.GET)

                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " & token)

                Dim jsonResponse As IRestResponse = Client.Execute(request)

                Dim serviceRes As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(jsonResponse.Content))

                Return jsonResponse.Content
            Catch ex As Exception

            End Try
            Return ""
        End Function

#End Region


    End Class

    ''' <summary>
    ''' Holds the four fields CreateDocument copies from its reply; file_upload_url is the target
    ''' that UploadDocument sends the file to.
    ''' </summary>
    Public Class GlyntDocModel
        Public Property Id As String
        Public Property content_md5 As String
        Public Property file_access_url As String
        Public Property file_upload_url As String
    End Class

End Namespace
