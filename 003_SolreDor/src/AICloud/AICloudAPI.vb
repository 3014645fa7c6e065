' Wraps REST calls to three document services and one file-save endpoint, each as a standalone
' Shared function built on RestSharp. Endpoints, user names, passwords and API keys come from
' appSettings, so the functions share nothing but those settings and the strings callers pass
' between them. The GlyntAPIUrl functions chain through their arguments: GetAccessToken yields the
' bearer token, GetDataPool the pool id, CreateDocument the upload URL that UploadDocument PUTs
' the file to, and GetDocURL a temporary link back. Every public function catches its own
' exceptions and answers with an empty string, False, or a half-filled model instead of throwing.
Imports System.Text
Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports SolreDor.DocumentsAVModel

Namespace AICloud
    Public Class AICloudAPI
        Public Sh As Object
#Region "Class-Models"
        Public Class IRampAI_result
            Public status As String
            Public message As String
            Public document_id As String
        End Class
#End Region
        ''' <summary>
        ''' Posts the configured FSUsername and FSPassword as a hand-built JSON body to a store path
        ''' under FilestackAPIUrl and returns the access_token field of the reply; an unreachable
        ''' host, a non-JSON reply or a missing field all end in the Catch and an empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function UploadFileStack(strProvider As String, fileName As String) As String
            Try
                Dim api_stack As String = Configuration.ConfigurationSettings.AppSettings.Item("FilestackAPIUrl")
                Dim fs_username As String = Configuration.ConfigurationSettings.AppSettings.Item("FSUsername")
                Dim fs_password As String = Configuration.ConfigurationSettings.AppSettings.Item("FSPassword")
                api_stack += "/store/{" & strProvider & "}/{HANDLE}?key={YOUR_FILESTACK_API_KEY}"
                Dim client As New RestClient(api_stack)
                Dim request As New RestRequest(Method.POST)
                request.AddHeader("postman-token", "20dba26c-cd03-b5ac-90d8-85e44eebe346")
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("content-type", "application/json")
                request.AddParameter("application/json", "{" & vbLf & vbTab & """username"": """ & fs_username & """," & vbLf & vbTab & """password"": """ & fs_password & """" & vbLf & "}", ParameterType.RequestBody)
                Dim response As IRestResponse = client.Execute(request)
                ' The reply goes through BlankEmptyArrays before parsing, so any bare [] arrives
                ' as an empty string value; the result is used late-bound, indexed by key name.
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                Dim access_token As String = ""
                If Not IsNothing(result) Then
                    access_token = result("access_token")
                End If
                ' When access_token is absent the index yields Nothing and this ToString throws,
                ' so the caller still gets an empty string from the Catch rather than Nothing.
                Return access_token.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' True only when the server accepted the upload with a success status.
        ''' </summary>
        Public Shared Function SaveFileOnServer(fileName As String) As Boolean
            Try
                ' A missing AICloudSaveFileUrl setting falls back to the built-in default address
                ' through the two-argument If.
                Dim client As RestClient = New RestClient(If(Configuration.ConfigurationSettings.AppSettings.Item("AICloudSaveFileUrl"), "http://www.filestore-host.example/Savefile"))
                ' A timeout of -1 removes the client limit, so a large upload waits as long as the
                ' server takes.
                client.Timeout = -1
                Dim request As RestRequest = New RestRequest(Method.POST)
                ' The whole file is read into memory and sent under the form field "file" with
                ' only its bare name; a missing or locked file throws here and the function
                ' returns False.
                request.AddFile("file", File.ReadAllBytes(fileName), Path.GetFileName(fileName))
                request.AlwaysMultipartFormData = True
                Dim response As IRestResponse = client.Execute(request)
                Return response.IsSuccessful
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Rewrites JSON text so empty arrays become the empty string value before deserializing.
        ''' The pattern matches either a whole quoted string, escapes included, or a bare [];
        ''' strings are matched first so brackets inside them stay intact, and each match is kept
        ''' unless it is a bare [] or the exact string "[]", which both become "". Example:
        ''' {"a":[],"b":"[x]","c":"[]"} becomes {"a":"","b":"[x]","c":""}. Only [] with nothing
        ''' between the brackets is touched, so [ ] is left as is. Nothing content makes
        ''' Regex.Replace throw, which each caller's Catch turns into its failure value.
        ''' </summary>
        Private Shared Function BlankEmptyArrays(ByVal content As String) As String
            Return Text.RegularExpressions.Regex.Replace(content, "(""(?:[^""\\]|\\.)*"")|\[\]",
                                 Function(m) If(m.Groups(1).Success AndAlso m.Value <> """[]""", m.Value, """"""))
        End Function
        ''' <summary>
        ''' Posts GlyntUsername and GlyntPassword to the get-token path and returns the access_token
        ''' of the reply, or an empty string on any failure, including a reply without that field.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetAccessToken() As String
            Try
                Dim api_url As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntAPIUrl")
                Dim username As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntUsername")
                Dim password As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntPassword")
                ' GlyntAPIUrl must end with a slash because every Glynt function appends its path
                ' directly: a base ending in /v1/ gives /v1/auth/get-token/.
                api_url += "auth/get-token/"
                Dim client As New RestClient(api_url)
                Dim request As New RestRequest(Method.POST)
                request.AddHeader("postman-token", "20dba26c-cd03-b5ac-90d8-85e44eebe346")
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("content-type", "application/json")
                request.AddParameter("application/json", "{" & vbLf & vbTab & """username"": """ & username & """," & vbLf & vbTab & """password"": """ & password & """" & vbLf & "}", ParameterType.RequestBody)
                Dim response As IRestResponse = client.Execute(request)
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                Dim access_token As String = ""
                If Not IsNothing(result) Then
                    access_token = result("access_token")
                End If
                Return access_token.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Reads the data-pools list with the bearer token and returns the id of the first pool
        ''' only.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetDataPool(token As String) As String
            Try
                Dim api_url As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntAPIUrl")
                api_url += "data-pools"
                Dim client As New RestClient(api_url)
                Dim request As New RestRequest(Method.GET)
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " + token)
                Dim response As IRestResponse = client.Execute(request)
                Dim results As String = ""
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                If Not IsNothing(result) Then
                    If Not IsNothing(result("results")) Then
                        ' The results array is turned back into text and parsed a second time so
                        ' it can be indexed late-bound, taking the id of entry 0. An empty list
                        ' was already rewritten to "" by BlankEmptyArrays, does not parse into an
                        ' array, so the indexing throws and the Catch returns an empty string.
                        Dim datapools As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(result("results").ToString()))
                        results = datapools(0)("id")
                    End If
                End If
                Return results
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Registers a document record in the given data pool and returns its id, MD5 and URLs. On
        ''' any failure the returned model is still an object but its properties stay Nothing, so
        ''' callers must test the fields, not the object.
        ''' </summary>
        <Obsolete>
        Public Shared Function CreateDocument(Token As String, DataPoolId As String, Md5Str As String, ContentType As String) As GlyntDocModel
            Dim glyntDoc As New GlyntDocModel
            Try
                Dim api_url As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntAPIUrl")
                api_url += "data-pools/" & DataPoolId & "/documents/"
                Dim client As New RestClient(api_url)
                Dim request As New RestRequest(Method.POST)
                request.AddHeader("Postman-Token", "ad1820b2-ce1b-4af5-b34b-6e5bb61b48f4")
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Content-Type", "application/json")
                request.AddHeader("Authorization", "Bearer " + Token)
                ' Ticks make the label differ between calls, though calls within the clock's
                ' resolution can share one.
                Dim label As String = "DK " & Date.Now.Ticks.ToString
                ' The JSON body is built by concatenation with a fixed tags list; UploadDocument
                ' takes the same Md5Str and ContentType values for its content-md5 and
                ' Content-Type headers.
                request.AddParameter("application/json", "{" & vbLf & vbTab & """label"": """ & label & """," & vbLf & vbTab & """content_type"": """ & ContentType & """," & vbLf & vbTab & """tags"":[""dk""]," & vbLf & vbTab & """content_md5"": """ & Md5Str & """" & vbLf & "}", ParameterType.RequestBody)
                Dim response As IRestResponse = client.Execute(request)
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                If Not IsNothing(result) Then
                    glyntDoc.Id = result("id")
                    glyntDoc.content_md5 = result("content_md5")
                    glyntDoc.file_access_url = result("file_access_url")
                    glyntDoc.file_upload_url = result("file_upload_url")
                End If
                Return glyntDoc
            Catch ex As Exception
                Return glyntDoc
            End Try
        End Function
        ''' <summary>
        ''' PUTs the raw file bytes to the file_upload_url returned by CreateDocument and returns
        ''' the HTTP status name, such as "OK" for 200, or an empty string if an exception occurs.
        ''' </summary>
        Public Shared Function UploadDocument(file_upload_url As String, Md5Str As String, ByVal file As String, ByVal ContentType As String, ByVal ext As String) As String
            Try
                Dim client As New RestClient(file_upload_url)
                Dim request As New RestRequest(Method.PUT)
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "s3.amazonaws.com")
                request.AddHeader("Postman-Token", "40fecbb4-6b22-4de4-8c82-a25fad1ec7e7,86b86546-69b5-44f8-b715-dc5425038b0b")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("content-md5", Md5Str)
                request.AddHeader("Content-Type", ContentType)
                ' fileExtension is the text after the first dot of ext: ".pdf" gives "pdf" and
                ' ".tar.gz" gives "tar"; an ext with no dot has no element 1, throws
                ' IndexOutOfRangeException and the function returns an empty string. filename is
                ' the path's name without its extension.
                request.AddHeader("Content-Disposition", String.Format("file; filename=""{0}""; documentid={1}; fileExtension=""{2}""",
                                                  System.IO.Path.GetFileNameWithoutExtension(file), 123, ext.Split(New Char() {"."c})(1)))
                Dim postData As Byte() = System.IO.File.ReadAllBytes(file)
                request.AddParameter(ContentType, postData, ParameterType.RequestBody)
                Dim response As IRestResponse = client.Execute(request)
                ' RestSharp reports a request that never got a reply as status 0, which ToString
                ' renders as "0" rather than a name.
                Return response.StatusCode.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Posts IRampAIAPIKey and a group id as form parameters to the workflow path. The reply is
        ''' XML, which SerializeXNode turns into JSON text with the root element as the single
        ''' top-level property, so &lt;xml&gt;&lt;id&gt;7&lt;/id&gt;&lt;/xml&gt; becomes
        ''' {"xml":{"id":"7"}}; a reply that is not well-formed XML throws and yields an empty
        ''' string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetIRampAIWorkflows(GroupID As String) As String
            Try
                Dim strAPIKey As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIKey")
                Dim strAPIUrl As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIUrl")
                strAPIUrl += "workflow"
                Dim client As New RestClient(strAPIUrl)
                Dim request As New RestRequest(Method.POST)
                request.AddParameter("api_key", strAPIKey)
                request.AddParameter("group_id", GroupID)
                Dim response As IRestResponse = client.Execute(request)
                Dim doc As XDocument = XDocument.Parse(response.Content)
                Return JsonConvert.SerializeXNode(doc)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Lists the documents of one workflow, converting the XML reply to JSON in the same way as
        ''' GetIRampAIWorkflows.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetIRampAIDocuments(WorkflowID As String, strStatus As String) As String
            Try
                Dim strAPIKey As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIKey")
                Dim strAPIUrl As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIUrl")
                strAPIUrl += "documents"
                Dim client As New RestClient(strAPIUrl)
                Dim request As New RestRequest(Method.POST)
                request.AddParameter("api_key", strAPIKey)
                request.AddParameter("workflow_id", WorkflowID)
                ' Only 50 items are requested and no page parameter is sent, so the result stops
                ' at the first page.
                request.AddParameter("items_per_page", "50")
                ' VB compares Nothing equal to "", so both an empty and a Nothing strStatus leave
                ' out the document_status parameter.
                If strStatus <> "" Then
                    request.AddParameter("document_status", strStatus)
                End If
                Dim response As IRestResponse = client.Execute(request)
                Dim doc As XDocument = XDocument.Parse(response.Content)
                Return JsonConvert.SerializeXNode(doc)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Uploads a local file as the multipart field userfile into a workflow and returns the
        ''' document_id from the reply.
        ''' </summary>
        <Obsolete>
        Public Shared Function IRampAIUploadDocument(File_Name As String, WorkflowID As String) As String
            Try
                Dim strAPIKey As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIKey")
                Dim strAPIUrl As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIUrl")
                Dim irampai_username As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIUsername")
                Dim irampai_password As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIPassword")
                strAPIUrl += "documents/upload"
                Dim client As New RestClient(strAPIUrl)
                Dim request As New RestRequest(Method.POST)
                request.AddParameter("api_key", strAPIKey)
                request.AddParameter("workflow_id", WorkflowID)
                request.AddParameter("after_api_download_status", "IRamp Download")
                request.AddFile("userfile", File_Name)
                Dim response As IRestResponse = client.Execute(request)
                Dim doc As XDocument = XDocument.Parse(response.Content)
                Dim json As String = JsonConvert.SerializeXNode(doc)
                Dim o As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(json)
                Dim document_id As String = ""
                If Not IsNothing(o) Then
                    ' The converted JSON is walked from xml to document_id, so the reply's root
                    ' element must be named xml; any other root leaves SelectToken("xml") Nothing,
                    ' the chained call throws and an empty string is returned.
                    document_id = CType(o.SelectToken("xml").SelectToken("document_id"), String)
                End If
                Return document_id
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Requests the document view for one document with a fixed button list and returns the
        ''' whole converted reply as JSON text, not a single field as IRampAIUploadDocument does.
        ''' </summary>
        <Obsolete>
        Public Shared Function IRampAIIndexDocument(DocumentID As String, nextDocID As String) As String
            Try
                Dim strAPIKey As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIKey")
                Dim strAPIUrl As String = Configuration.ConfigurationSettings.AppSettings.Item("IRampAIAPIUrl")
                strAPIUrl += "documents/ui"
                Dim client As New RestClient(strAPIUrl)
                Dim request As New RestRequest(Method.POST)
                request.AddParameter("api_key", strAPIKey)
                request.AddParameter("document_id", DocumentID)
                request.AddParameter("buttons", "index,qa,reject,output,save")
                If nextDocID <> "" Then
                End If
                Dim response As IRestResponse = client.Execute(request)
                Dim doc As XDocument = XDocument.Parse(response.Content)
                Dim json As String = JsonConvert.SerializeXNode(doc)
                Dim o As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(json)
                Dim document_id As String = ""
                If Not IsNothing(o) Then
                End If
                Return json
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Fetches the file record of one document and returns its file_temp_url; a missing field
        ''' or failed request gives an empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetDocURL(fDocID As String, DataPoolId As String, token As String) As String
            Try
                Dim api_url As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntAPIUrl")
                api_url += "data-pools/" & DataPoolId & "/documents/" & fDocID & "/file/"
                Dim client As New RestClient(api_url)
                Dim request As New RestRequest(Method.GET)
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " + token)
                Dim response As IRestResponse = client.Execute(request)
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                Dim access_url As String = ""
                If Not IsNothing(result) Then
                    access_url = result("file_temp_url")
                End If
                Return access_url.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Returns the raw JSON body of the first page of a pool's documents, limit 50 at offset 0.
        ''' The body is still parsed first, so a non-empty reply that is not valid JSON throws there
        ''' and the function returns an empty string instead of the text.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetAllDocuments(DataPoolId As String, token As String) As String
            Try
                Dim api_url As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntAPIUrl")
                api_url += "data-pools/" & DataPoolId & "/documents/?limit=50&offset=0"
                Dim client As New RestClient(api_url)
                Dim request As New RestRequest(Method.GET)
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " + token)
                Dim response As IRestResponse = client.Execute(request)
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                Dim results As String = ""
                If Not IsNothing(result) Then
                    results = result("response")
                End If
                Return response.Content
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Returns the pool's training-sets reply text as received; as in GetAllDocuments, the
        ''' parse before the return turns a non-JSON reply into an empty string.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetAllTrainingSets(DataPoolId As String, token As String) As String
            Try
                Dim api_url As String = Configuration.ConfigurationSettings.AppSettings.Item("GlyntAPIUrl")
                api_url += "data-pools/" & DataPoolId & "/training-sets/"
                Dim client As New RestClient(api_url)
                Dim request As New RestRequest(Method.GET)
                request.AddHeader("cache-control", "no-cache")
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("accept-encoding", "gzip, deflate")
                request.AddHeader("Host", "api.glynt.ai")
                request.AddHeader("Postman-Token", "50ccf3e2-19f9-4766-9de9-a0e8ab66bded,71478dbe-f668-41bd-b137-01ad67a44957")
                request.AddHeader("Cache-Control", "no-cache")
                request.AddHeader("Accept", "*/*")
                request.AddHeader("User-Agent", "PostmanRuntime/7.13.0")
                request.AddHeader("Authorization", "Bearer " + token)
                Dim response As IRestResponse = client.Execute(request)
                Dim result As Object = JsonConvert.DeserializeObject(BlankEmptyArrays(response.Content))
                Dim results As String = ""
                Return response.Content
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Carries the fields CreateDocument reads from the create reply; file_upload_url is what
    ''' UploadDocument sends the file to, and every property is Nothing when creation failed.
    ''' </summary>
    Public Class GlyntDocModel
        Property Id As String
        Property content_md5 As String
        Property file_access_url As String
        Property file_upload_url As String
    End Class
End Namespace
