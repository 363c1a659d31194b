' Wraps the Xero accounting API for the rest of the program. It keeps OAuth2 tokens read from a
' semicolon-separated token file, sends XML GET, POST and PUT requests with bearer and tenant
' headers, and turns the replies into the program's list and entity objects. Public API methods
' build a URL with XeroURLBuilder and call Read, Read2, ReadPDF or Write. Those call the low-level
' OAuth2Read, OAuth2Read2 and OAuth2Write and, on failure, pass the exception to HandleRequestEx,
' which turns a WebException into a RequestException; when the server reports an expired token, it
' renews the tokens and the wrapper retries the same request. PerformOAuth2 (or LoadOAuth2Config)
' must run first so that AuthToken and TokenPath are set, because each API request reads
' AuthToken. Most methods report failure through LastError, the Logging instance and result
' properties such as PaymentID, CreditID and DepositID rather than by throwing; the exceptions are
' the methods that rethrow.
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class XeroManager

    Public xCredID As String
#Region "Properties"
    ''' <summary>
    ''' Client credentials used only for token refresh, where GetEncodedKeys joins them as
    ''' "ClientId:ClientSecret" for the HTTP Basic header; the refresh fails with an exception if
    ''' either one is empty.
    ''' </summary>
    Public Property ClientId As String = ""
    Public Property ClientSecret As String = ""
    ''' <summary>
    ''' Result slots filled from server replies: DepositID by AddBankDeposit, CreditID by
    ''' AddCreditNote and PaymentID by AddPayment. Each keeps its last value until the next
    ''' successful call of its method, so read it straight after that call returns True or a
    ''' non-empty string.
    ''' </summary>
    Public Property DepositID As String = ""
    Public Property CreditID As String = ""
    Public Property PaymentID As String = ""
    ''' <summary>
    ''' Holds the 11 characters after the leading '&lt;' of the last body Write sent; Write compares
    ''' it to choose between PUT and POST, and CreateContact clears it beforehand.
    ''' </summary>
    Public Property xType As String = ""
    ''' <summary>
    ''' Set by VerifyOAuth2 to the Name of the last Organisation element in the server's reply.
    ''' </summary>
    Public Property OrgName As String = ""

    ''' <summary>
    ''' Builds a multi-line text of the current tokens, the tenant and the organisation name for
    ''' display. AuthToken must already be loaded by LoadOAuth2Config or PerformOAuth2, or the
    ''' member access throws. Unlike the log lines, the tokens here are not masked.
    ''' </summary>
    Public Function ReturnTokenData() As String
        Return "Access token: " + vbCrLf + AuthToken.AccessToken + vbCrLf +
                   "Refresh token: " + vbCrLf + AuthToken.RefreshToken + vbCrLf +
                   "Tenant ID: " + vbCrLf + AuthToken.TenantId + vbCrLf +
                   "Organization: " + vbCrLf + OrgName
    End Function

    ''' <summary>
    ''' Logger given to the constructor. Almost every method writes to it, including on error paths,
    ''' so the instance passed in must not be Nothing.
    ''' </summary>
    Private TraceMgr As Logging
#End Region

#Region "Constructors"
    Public Sub New(traceManager As Logging)
        TraceMgr = traceManager
    End Sub
#End Region

#Region "Helper functions"
    ''' <summary>
    ''' Prefixes a method name with the class name for the log source field, so "Read" becomes
    ''' "XeroManager.Read".
    ''' </summary>
    Private Function FN(methodName As String) As String
        Return "XeroManager." + methodName
    End Function

    ''' <summary>
    ''' Sets the process-wide ServicePointManager protocol flags to TLS 1.2 or 1.1, replacing
    ''' whatever was set before. Each request method calls it just before creating its
    ''' HttpWebRequest, so the setting is in place even if other code changed it in the meantime.
    ''' </summary>
    Public Sub EnableTls11Or12()
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Hides all but the last four characters of a token for logging. "abcdef123" gives "****f123",
    ''' a token of four or fewer characters gives "****", and Nothing or "" gives "(empty)".
    ''' </summary>
    Private Function MaskToken(token As String) As String
        If String.IsNullOrEmpty(token) Then Return "(empty)"
        If token.Length <= 4 Then Return "****"
        Return "****" & token.Substring(token.Length - 4)
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Current access token, refresh token and tenant ID. LoadOAuth2Config fills it, RenewTokens
    ''' replaces it as a whole, and every API request reads it for the Bearer and Xero-tenant-id
    ''' headers.
    ''' </summary>
    Private AuthToken As OAuth2
    ''' <summary>
    ''' Message from the most recent failure recorded by any method. It is never cleared on success,
    ''' so it only means something right after a call has reported failure.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return _LastError
        End Get
    End Property
    Dim _LastError As String = String.Empty
    ''' <summary>
    ''' Token file path. PerformOAuth2 sets it, and RenewTokens writes the new tokens here when it
    ''' is called with an empty path.
    ''' </summary>
    Public Property TokenPath As String
    ''' <summary>
    ''' Set by HandleRequestEx to the parsed server message of the last WebException;
    ''' AllocatePrePmnt returns it on failure.
    ''' </summary>
    Public Property errString As String
    ''' <summary>
    ''' Pattern for the DateFrom and DateTo header values sent by the paged purchase order query.
    ''' </summary>
    Private DateFilterFormat As String = "yyyy-MM-dd"
#End Region


    ''' <summary>
    ''' Plain holder for one token set. The token file stores the same three values in the order
    ''' AccessToken;RefreshToken;TenantId.
    ''' </summary>
    Public Class OAuth2
        Public Property AccessToken() As String
        Public Property TenantId() As String
        Public Property RefreshToken() As String
    End Class

    ''' <summary>
    ''' Exception built from a failed WebException. It reads the server's error body, either an XML
    ''' ApiException or JSON with Title, Status and Detail, into ErrorNumber, Subject, Messages and
    ''' a combined Message. HandleRequestEx uses its TokenExpired and ErrorNumber to choose between
    ''' renewing the tokens and reporting the error.
    ''' </summary>
    Public Class RequestException
        Inherits Exception

        ''' <summary>
        ''' Server error code as text. Starting at Nothing lets the constructor tell whether the XML
        ''' attempt found one; once a non-empty body has been parsed, the Finally step turns a
        ''' remaining Nothing into "".
        ''' </summary>
        Public Property ErrorNumber As String = Nothing
        Public Property [Type] As String = ""
        Public Property Subject As String = ""
        Public Property Messages As New List(Of String)
        ''' <summary>
        ''' Message is overridden because the base constructor receives "" and the real text is only
        ''' known after parsing; _MyMessage holds that text.
        ''' </summary>
        Private _MyMessage As String = ""
        Public Overrides ReadOnly Property Message As String
            Get
                Return _MyMessage
            End Get
        End Property
        ''' <summary>
        ''' True when the body mentions "tokenexpired" in any letter case; HandleRequestEx then
        ''' renews the tokens and lets the caller retry.
        ''' </summary>
        Public Property TokenExpired As Boolean = False
        Public Property errString As String
        ''' <summary>
        ''' Raw error body, kept so that callers such as CreateContacts can parse item-level
        ''' failures from it.
        ''' </summary>
        Public Property ResponseString As String = Nothing

        ''' <summary>
        ''' The WebException becomes the InnerException. The message is built from the body in three
        ''' stages: XML first, then JSON if XML produced no ErrorNumber, then joining the collected
        ''' messages.
        ''' </summary>
        Public Sub New(webEx As WebException)
            MyBase.New("", webEx)
            ' A WebException without a Response, such as a DNS failure or a timeout, has no body,
            ' so its own Message is used.
            If webEx.Response IsNot Nothing Then
                Try
                    Using responseStream As Stream = webEx.Response.GetResponseStream()
                        Dim reader As New StreamReader(responseStream)
                        ResponseString = reader.ReadToEnd()
                        errString = ""
                        ' An empty body skips parsing and falls back to the WebException's own
                        ' message.
                        If Not String.IsNullOrEmpty(ResponseString) Then
                            Try
                                Dim doc As New XmlDocument
                                doc.LoadXml(ResponseString)
                                ' If the body is not XML, LoadXml throws before ErrorNumber is
                                ' assigned, Subject becomes "Request failed", and the JSON attempt
                                ' below runs.
                                Dim apiException As XmlElement = doc("ApiException")
                                ErrorNumber = ExtensionMethods.GetText(apiException, "ErrorNumber", "")
                                [Type] = ExtensionMethods.GetText(apiException, "Type", "")
                                Subject = ExtensionMethods.GetText(apiException, "Message", "")
                                ' The '//' path searches the whole document, so each
                                ' ValidationError message becomes a separate entry. errString gets
                                ' them run together with no separator, so "A" and "B" give "AB".
                                For Each node As XmlNode In apiException.SelectNodes("//ValidationErrors/ValidationError")
                                    Messages.Add(ExtensionMethods.GetText(node, "Message", ""))
                                    errString &= ExtensionMethods.GetText(node, "Message", "")
                                Next
                                ' With no validation errors, the top-level Message is the only
                                ' entry.
                                If Messages.Count = 0 Then Messages.Add(Subject)
                                apiException = Nothing
                            Catch ex As Exception
                                Subject = "Request failed"
                            End Try
                            Try
                                ' ErrorNumber that is still Nothing means the XML attempt never
                                ' set it, so the body is read as JSON instead.
                                If ErrorNumber Is Nothing Then
                                    ' The text check runs before JSON parsing, so TokenExpired is
                                    ' set even when the body is not valid JSON.
                                    If ResponseString.ToLower().Contains("tokenexpired") Then TokenExpired = True
                                    Dim json As JObject = JObject.Parse(ResponseString)
                                    Subject = ExtensionMethods.TryToString(json("Title"), "")
                                    ErrorNumber = ExtensionMethods.TryToString(json("Status"), "")
                                    Dim detail As String = ExtensionMethods.TryToString(json("Detail"), "").Trim()
                                    ' Detail is preferred over Title. When both are empty, no
                                    ' message is added and the raw body becomes the message below.
                                    If detail.Length > 0 Then
                                        Messages.Add(detail)
                                    ElseIf Subject.Length > 0 Then
                                        Messages.Add(Subject)
                                    End If
                                End If
                            Catch ex As Exception
                                ' Reached when JSON parsing fails. A body that still mentions
                                ' tokenexpired is treated as a 401, so HandleRequestEx renews the
                                ' tokens.
                                If ResponseString.ToLower().Contains("tokenexpired") Then
                                    ErrorNumber = "401"
                                    Subject = "TokenExpired"
                                    TokenExpired = True
                                End If
                            Finally
                                If ErrorNumber Is Nothing Then ErrorNumber = String.Empty
                                _MyMessage = ""
                                ' Messages are joined with line breaks, so ["Name is required",
                                ' "Email is invalid"] gives two lines. If there are none, the
                                ' whole raw body becomes the message.
                                If Messages.Count > 0 Then
                                    For Each msg As String In Messages
                                        If _MyMessage.Length = 0 Then
                                            _MyMessage = msg
                                        Else
                                            _MyMessage &= vbCrLf & msg
                                        End If
                                    Next
                                Else
                                    _MyMessage = ResponseString
                                End If
                                _MyMessage = _MyMessage.Trim()
                            End Try
                        Else
                            _MyMessage = webEx.Message
                        End If
                    End Using
                Catch ex As Exception
                    If String.IsNullOrEmpty(_MyMessage) Then
                        _MyMessage = webEx.Message & ". Unable to parse error: " & ex.Message
                    End If
                End Try
            Else
                _MyMessage = webEx.Message
            End If
        End Sub

        Private Function HazTubes(Optional host As String = "https://api.xero.com") As Boolean
            Dim Result As Boolean
            Try
                Using WC As WebClient = New WebClient
                    Using response As Stream = WC.OpenRead(host)
                        Result = True
                    End Using
                End Using
            Catch
                Result = False
            End Try
            Return Result
        End Function
    End Class

#Region "OAuth2 Functions"
    ''' <summary>
    ''' Tests reachability by opening the URL with WebClient. It returns True only when OpenRead
    ''' succeeds; any exception, including an HTTP error status from the server, gives False.
    ''' HandleRequestEx uses it to tell a lost network from other errors.
    ''' </summary>
    Public Function CheckHost(Optional host As String = "https://api.xero.com") As Boolean
        Dim Result As Boolean
        Try
            ' Test it...
            Using WC As WebClient = New WebClient
                Using response As Stream = WC.OpenRead(host)
                    Result = True
                End Using
            End Using
        Catch
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Entry point for connecting. It loads the token file and makes sure an access token exists,
    ''' then checks that token against the Organisation endpoint; if the check fails, it renews once
    ''' and checks again. On any failure it returns False with LastError set instead of throwing.
    ''' </summary>
    Public Function PerformOAuth2(TokenPath As String) As Boolean
        Try
            ' Stored before anything else because RenewTokens("") below writes the renewed tokens
            ' to Me.TokenPath.
            Me.TokenPath = TokenPath
            LoadOAuth2Config(TokenPath)
            ' Without a refresh token no renewal is possible, so an empty second field in the file
            ' means the connection was never set up.
            If String.IsNullOrEmpty(AuthToken.RefreshToken) Then
                Throw New Exception("Access to Xero is not configured")
            End If
            If String.IsNullOrEmpty(AuthToken.AccessToken) Then
                If RenewTokens("") = False Then
                    Throw New Exception("Authorization to Xero is invalid")
                End If
            End If
            ' VerifyOAuth2 does not retry on its own, so an expired access token shows up here as
            ' False and is handled by one renewal and a second verification.
            Dim Result As Boolean = VerifyOAuth2(TokenPath)
            If Result = False Then
                Result = RenewTokens(TokenPath)
                If Result = True Then
                    Result = VerifyOAuth2(TokenPath)
                End If
            End If
            Return Result
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("PerformOAuth2"), "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole token file and splits it on ';' into a fresh AuthToken. A read failure is
    ''' rethrown with the file error in the message. The tokens are logged masked.
    ''' </summary>
    Public Sub LoadOAuth2Config(TokenPath As String)
        Dim FileContents As String = ""
        Try
            Using File As StreamReader = System.IO.File.OpenText(TokenPath)
                FileContents = File.ReadToEnd
            End Using
        Catch ex As Exception
            Throw New Exception("Cannot read token file: " + ex.Message)
        End Try

        ' Extract the token values separated by semicolons...
        Dim Tokens() As String = (FileContents + ";;;").Split(";"c)

        ' Three extra ';' are appended before the split, so the array always has at least four
        ' entries and a file with missing fields gives "" instead of an index error. For example,
        ' "abc;def" becomes "abc;def;;;", giving AccessToken "abc", RefreshToken "def" and
        ' TenantId "".
        AuthToken = New OAuth2
        AuthToken.AccessToken = Tokens(0)
        AuthToken.RefreshToken = Tokens(1)
        AuthToken.TenantId = Tokens(2)
        TraceMgr.LogComment("LoadOAuth2Config AccessToken: " & MaskToken(AuthToken.AccessToken), "")
        TraceMgr.LogComment("LoadOAuth2Config RefreshToken: " & MaskToken(AuthToken.RefreshToken), "")
        ' TenantId is logged in full; only the two tokens are masked.
        TraceMgr.LogComment("LoadOAuth2Config TenantId: " & AuthToken.TenantId, "")
    End Sub

    ''' <summary>
    ''' Checks the current access token by reading the Organisation endpoint, and sets OrgName as it
    ''' goes. It loads the token file first only when AuthToken is still Nothing. It returns True
    ''' when the reply parses as a XeroOrganisation, and False otherwise with LastError set.
    ''' </summary>
    Public Function VerifyOAuth2(TokenPath As String) As Boolean

        If AuthToken Is Nothing Then
            LoadOAuth2Config(TokenPath)
        End If

        Try
            ' Calls OAuth2Read directly rather than Read, so an expired token is not renewed here;
            ' the failure comes back as False for PerformOAuth2 to handle.
            Dim oDoc As XmlDocument = OAuth2Read(New XeroURLBuilder("Organisation").ToString)
            Dim OrgList As XmlNodeList = oDoc.GetElementsByTagName("Organisation")
            Dim Organisation As XmlNode
            For Each Organisation In OrgList
                OrgName = Organisation("Name").InnerText
            Next
            ' Now have a test object.
            Try
                ' Constructing the object is the parse check, and the object is not used further.
                ' If it throws, the reply XML is logged and the error goes to the outer handler,
                ' which returns False.
                Dim x As New XeroOrganisation(oDoc)
                TraceMgr.LogComment("Organisation xml:" & oDoc.OuterXml, "")
                TraceMgr.LogComment("AccessToken accepted", FN("VerifyOAuth2"))
                Return True
            Catch ex As Exception
                TraceMgr.LogException(ex, FN("VerifyOAuth2_ParseXeroOrganisation"), oDoc.InnerXml, False)
                Throw ex
            End Try

        Catch ex As Exception
            _LastError = ex.Message
            ' A WebException is converted so that LastError carries the server's parsed message
            ' instead of the generic HTTP text; a 403 also gets a hint about the organisation.
            If TypeOf ex Is WebException Then
                Dim requestEx As New RequestException(CType(ex, WebException))
                _LastError = requestEx.Message
                If requestEx.ErrorNumber = "403" Then _LastError &= " - Check if Xero organisation is still active."
                ex = requestEx
            End If
            TraceMgr.LogException(ex, FN("VerifyOAuth2"), "", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Public form that takes the refresh token and tenant as strings and returns the new token
    ''' set, or Nothing with LastError set on failure. It changes neither AuthToken nor the token
    ''' file; RenewTokens does that.
    ''' </summary>
    Public Function RefreshOAuth2(refreshToken As String, tenantId As String) As OAuth2
        Try
            Dim token As New OAuth2 With {
                .RefreshToken = refreshToken,
                .TenantId = tenantId
                }
            Return RefreshOAuth2(token)
        Catch ex As Exception
            If TypeOf ex Is WebException Then
                ex = New RequestException(CType(ex, WebException))
            End If
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("VerifyOAuth2"), "", False)
            Return Nothing
        End Try
    End Function

    ' use OAuth2 class instead of a string token
    Private Function RefreshOAuth2(token As OAuth2) As OAuth2
        Return RefreshOAuth2FromClient(token)
    End Function

    ''' <summary>
    ''' Exchanges the refresh token for a new token pair at the token URL, using a form-encoded POST
    ''' with Basic client credentials. Errors are logged and rethrown unchanged to the caller.
    ''' </summary>
    Private Function RefreshOAuth2FromClient(token As OAuth2) As OAuth2
        Try
            TraceMgr.LogComment("Attempting to refresh tokens (client)", "")
            TraceMgr.LogComment("Using RefreshToken: " + MaskToken(token.RefreshToken), "")
            EnableTls11Or12()

            Dim requestUrl As String = XeroURLBuilder.TokenURL
            Dim request As HttpWebRequest = WebRequest.Create(requestUrl)
            request.Method = "POST"
            ' GetEncodedKeys throws when ClientId or ClientSecret is empty, so that check happens
            ' before anything is sent.
            request.Headers.Add("Authorization", "Basic " & GetEncodedKeys())
            request.UserAgent = "ClientAgent/1.0"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim body As String = "grant_type=refresh_token&refresh_token=" & token.RefreshToken
            Dim encoding As New UTF8Encoding()
            Dim bodyByte As Byte() = encoding.GetBytes(body)
            ' ContentLength is the UTF-8 byte count of the body, not its character count.
            request.ContentLength = bodyByte.Length

            Using newStream As Stream = request.GetRequestStream()
                newStream.Write(bodyByte, 0, bodyByte.Length)
            End Using
            Dim text As String = Nothing
            Dim response As WebResponse = request.GetResponse()
            Using sr As New StreamReader(response.GetResponseStream())
                text = sr.ReadToEnd()
            End Using
            ' The JSON reply is read as flat string pairs. A missing access_token or refresh_token
            ' key gives Nothing for that field instead of an error.
            Dim values As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(text)
            ' Only the two token fields are taken from the reply, so TenantId is copied from the
            ' old token set.
            Dim newToken As New OAuth2 With {
                .TenantId = token.TenantId,
                .AccessToken = If(values.ContainsKey("access_token"), values("access_token"), Nothing),
                .RefreshToken = If(values.ContainsKey("refresh_token"), values("refresh_token"), Nothing)
                }
            TraceMgr.LogComment("New tokens received.", "")
            TraceMgr.LogComment("Old RefreshToken: " + MaskToken(token.RefreshToken) + "  New RefreshToken: " + MaskToken(newToken.RefreshToken), "")
            Return newToken
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("RefreshOAuth2FromClient"), "", False)
            Throw ex
        End Try
    End Function
#End Region

    Private Function GetEncodedKeys() As String
        Try
            If String.IsNullOrEmpty(ClientId) Or String.IsNullOrEmpty(ClientSecret) Then
                Throw New Exception("Both ClientId or ClientSecret are required to refresh token")
            End If
            ' Basic credentials are the Base64 of the UTF-8 bytes of "ClientId:ClientSecret".
            Return Base64Encode(ClientId & ":" & ClientSecret)
        Catch
            Throw
        End Try
    End Function
    Private Function Base64Encode(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>
    ''' Reads XML with automatic token renewal. On failure, HandleRequestEx reports whether a
    ''' renewal succeeded, and if so the same URL is read again. Any other failure returns Nothing,
    ''' so callers must check for Nothing; the cause is in LastError and the log.
    ''' </summary>
    Private Function Read(url As String) As XmlDocument
        Dim Result As XmlDocument = Nothing
        Try
            Result = OAuth2Read(url)
        Catch ex As Exception
            If HandleRequestEx(ex, "Read", False) Then
                'Retry
                Result = Read(url)
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Same as Read, but sends extra request headers paired by position from the two arrays.
    ''' </summary>
    Private Function Read2(url As String, httpHeaderNames() As String, httpHeaderValues() As String) As XmlDocument
        Dim Result As XmlDocument = Nothing
        Try
            Result = OAuth2Read2(url, httpHeaderNames, httpHeaderValues)
        Catch ex As Exception
            If HandleRequestEx(ex, "Read2", False) Then
                'Retry
                Result = Read2(url, httpHeaderNames, httpHeaderValues)
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Downloads a document as a PDF by asking for application/pdf on the same resource URL. It
    ''' returns the open response stream, which the caller must dispose, or Nothing when the request
    ''' fails and renewal does not help.
    ''' </summary>
    Private Function ReadPDF(url As String) As Stream
        Try
            EnableTls11Or12()
            Dim request As HttpWebRequest = WebRequest.Create(url)
            request.Method = "GET"
            request.Headers.Add("Authorization", "Bearer " + AuthToken.AccessToken)
            request.Headers.Add("Xero-tenant-id", AuthToken.TenantId)
            request.UserAgent = "UserAgent/1.0"
            request.Accept = "application/pdf"
            Dim response As WebResponse = request.GetResponse()
            ' The caller reads the stream later, so neither the stream nor the response is
            ' disposed here.
            Dim s As Stream = response.GetResponseStream()
            'do not close the stream or it will break
            Return s
        Catch ex As Exception
            If HandleRequestEx(ex, "ReadPDF", False) Then 'Retry
                Return ReadPDF(url)
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends an XML body with PUT or POST and returns the raw reply text. On failure, a successful
    ''' token renewal leads to a new attempt through recursion. Otherwise the exception, possibly
    ''' replaced by HandleRequestEx with a RequestException, is rethrown.
    ''' </summary>
    Private Function Write(url As String, xml As String, Optional isAddNew As Boolean = False) As String
        Try
            ' Mid is 1-based, so this skips the '<' and takes up to 11 characters.
            ' "<Allocations>..." gives "Allocations", "<Allocation>..." gives "Allocation>",
            ' "<Contacts><Contact>" gives "Contacts><C", and an empty body gives "".
            xType = Mid(xml, 2, 11)
            ' PUT is used for allocation bodies and when the caller marks the request as new;
            ' everything else is sent as POST.
            If xType = "Allocations" Or isAddNew = True Or xType = "Allocation>" Then
                Return OAuth2Write("PUT", url, xml)
            Else
                Return OAuth2Write("POST", url, xml)
            End If
        Catch ex As Exception 'Force New Token
            ' Passing ex by reference lets HandleRequestEx swap it for a RequestException, so the
            ' rethrow below carries the parsed server message.
            If HandleRequestEx(ex, "Write", False) Then 'Retry
                Return Write(url, xml, isAddNew)
            Else
                Throw ex
            End If
        End Try
    End Function

#Region "Exception functions"
    ''' <summary>
    ''' Central error step for the request wrappers. It records LastError and converts a
    ''' WebException into a RequestException through the ByRef parameter. It returns True only when
    ''' the server said the token expired and RenewTokens then succeeded, and the caller retries on
    ''' True. Other outcomes are logged, with displayError passed on to the logger, and return
    ''' False.
    ''' </summary>
    Private Function HandleRequestEx(ByRef ex As Exception, source As String, displayError As Boolean) As Boolean
        Dim value As String = ""
        Try
            _LastError = ex.Message
            source = FN(source)
            Dim webEx As WebException = TryCast(ex, WebException)
            If webEx IsNot Nothing Then
                Dim requestEx As New RequestException(webEx)
                ex = requestEx
                value = "Response=" + requestEx.ResponseString
                _LastError = requestEx.Message
                errString = requestEx.Message
                TraceMgr.LogComment(String.Format("RequestException at {0};  Subject: '{1}';  ErrorNumber: '{2}';  Message: '{3}';  Messages.Count: {4};  ResponseString: '{5}'", source, requestEx.Subject, requestEx.ErrorNumber, requestEx.Message, requestEx.Messages.Count.ToString(), requestEx.ResponseString), "XeroManager.HandleRequestEx")
                ' Checked first, so an expired token is renewed whatever else the error says. This
                ' branch logs and returns without reaching the final log call.
                If requestEx.TokenExpired Then
                    TraceMgr.LogException(ex, source, "", False)
                    Return RenewTokens("")
                ElseIf requestEx.ErrorNumber = "403" Then
                    _LastError = _LastError & " Check if Xero organisation is active."
                ElseIf Not CheckHost(New Uri(XeroURLBuilder.APIURL).GetLeftPart(UriPartial.Authority)) Then
                    _LastError = "Cannot reach Xero server, check internet connection"
                    ex = New Exception(_LastError, webEx)
                End If
            End If
        Catch handlerEx As Exception
            TraceMgr.LogException(handlerEx, "HandleRequestEx", value, False)
        End Try
        TraceMgr.LogException(ex, source, value, displayError)
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Exchanges the current refresh token for a new pair, makes the result the live AuthToken, and
    ''' writes it to the token file as "access;refresh;tenant", the format LoadOAuth2Config reads.
    ''' If either the refresh or the file write fails, it logs the error and returns False.
    ''' </summary>
    Private Function RenewTokens(Optional TokenPath As String = "") As Boolean
        Try
            If String.IsNullOrEmpty(TokenPath) Then TokenPath = Me.TokenPath
            ' Throws when ClientId or ClientSecret is missing or the server rejects the refresh
            ' token; AuthToken is then left unchanged.
            Dim newAuthToken As OAuth2 = RefreshOAuth2(AuthToken)
            'newToken variable is critical because Xero uses rotating token to improve OAUth security
            AuthToken = newAuthToken
            Dim TokenString As String = newAuthToken.AccessToken + ";" + newAuthToken.RefreshToken + ";" + newAuthToken.TenantId
            ' File.CreateText overwrites the whole file, so the previous token set is gone after
            ' this line.
            Using SR As StreamWriter = File.CreateText(TokenPath)
                SR.Write(TokenString)
            End Using
            Return True
        Catch ex As Exception
            If TypeOf ex Is WebException Then
                ex = New RequestException(CType(ex, WebException))
            End If
            TraceMgr.LogException(ex, FN("RefreshToken"), "", False)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Low-level GET that asks for XML and parses the reply into an XmlDocument. Any failure,
    ''' whether HTTP or XML parsing, sets LastError, is logged and is rethrown unchanged, so the
    ''' caller's handler can inspect the WebException.
    ''' </summary>
    Private Function OAuth2Read(url As String) As XmlDocument
        Try
            EnableTls11Or12()
            Dim request As HttpWebRequest = WebRequest.Create(url)
            request.Method = "GET"
            request.Headers.Add("Authorization", "Bearer " + AuthToken.AccessToken)
            request.Headers.Add("Xero-tenant-id", AuthToken.TenantId)
            request.UserAgent = "ClientAgent/1.0"
            request.Accept = "application/xml"
            Dim response As WebResponse = request.GetResponse()
            Using sr As StreamReader = New StreamReader(response.GetResponseStream())
                Dim xml As String = sr.ReadToEnd()
                Dim oDoc As New XmlDocument
                oDoc.LoadXml(xml)
                Return oDoc
            End Using
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("OAuth2Read"), "", False)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Like OAuth2Read, but adds caller-supplied headers. An Add that throws, for example for a
    ''' restricted header or a missing value, is skipped silently.
    ''' </summary>
    Private Function OAuth2Read2(url As String, httpHeaderNames() As String, httpHeaderValues() As String) As XmlDocument
        Try
            EnableTls11Or12()
            Dim request As HttpWebRequest = WebRequest.Create(url)
            request.Method = "GET"
            request.Headers.Add("Authorization", "Bearer " + AuthToken.AccessToken)
            request.Headers.Add("Xero-tenant-id", AuthToken.TenantId)
            request.UserAgent = "ClientAgent/1.0"
            request.Accept = "application/xml"

            Dim count As Integer = 0
            For Each headerName As String In httpHeaderNames
                Try
                    request.Headers.Add(headerName, httpHeaderValues(count))
                    count += 1
                Catch
                End Try
            Next
            Dim response As WebResponse = request.GetResponse()
            Using sr As StreamReader = New StreamReader(response.GetResponseStream())
                Dim xml As String = sr.ReadToEnd()
                Dim oDoc As New XmlDocument
                oDoc.LoadXml(xml)
                Return oDoc
            End Using
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("OAuth2Read2"), "", False)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Low-level send of an XML body with the given method. It returns the reply text unparsed and
    ''' lets exceptions go straight to the caller.
    ''' </summary>
    Private Function OAuth2Write(method As String, url As String, xml As String) As String
        Try
            EnableTls11Or12()
            Dim request As HttpWebRequest = WebRequest.Create(url)
            request.Method = method
            request.Headers.Add("Authorization", "Bearer " + AuthToken.AccessToken)
            request.Headers.Add("Xero-tenant-id", AuthToken.TenantId)
            request.UserAgent = "ClientAgent/1.0"
            request.ContentType = "application/xml"
            request.Accept = "application/xml"

            Dim encoding As New UTF8Encoding()
            Dim bodyByte As Byte() = encoding.GetBytes(xml)
            ' The length is taken from the encoded bytes, so non-ASCII characters in the XML count
            ' by their UTF-8 size.
            request.ContentLength = bodyByte.Length
            Using newStream As Stream = request.GetRequestStream()
                newStream.Write(bodyByte, 0, bodyByte.Length)
            End Using
            Dim text As String = Nothing
            Dim response As WebResponse = request.GetResponse()
            Using sr As New StreamReader(response.GetResponseStream())
                text = sr.ReadToEnd()
            End Using
            Return text
        Catch
            Throw
        End Try
    End Function

#Region "Contacts API"
    ''' <summary>
    ''' Returns Xero contact list
    ''' </summary>
    ''' <param name="orderBy"></param>
    ''' <returns></returns>
    Public Function GetContactsList(Optional orderBy As String = "") As XeroContactList
        ' Gets all contacts, optionally sorted. On any failure it logs with displayError set and
        ' returns an empty list.
        Dim Result As New XeroContactList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Contacts")
            url.OrderBy = orderBy
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Result.LoadXml(response)
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetContactsList"), "", True)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Gets contacts matching one property. The name "ID" is special: it passes the value to the
    ''' builder as the resource ID, as GetContact does, instead of adding a filter. Any other name
    ''' becomes a filter with the given method.
    ''' </summary>
    Public Function GetContactsList(filterMethod As XeroURLBuilder.MethodName, filterValue As String, Optional filterPropertyName As String = "Name", Optional orderBy As String = "") As XeroContactList
        Dim Result As New XeroContactList
        Try
            If filterPropertyName = "ID" Then
                Dim url As XeroURLBuilder = New XeroURLBuilder("Contacts", filterValue)
                Dim response As XmlDocument = Read(url.ToString)
                If response IsNot Nothing Then
                    Result.LoadXml(response)
                End If
            Else
                Dim url As XeroURLBuilder = New XeroURLBuilder("Contacts")
                url.AddFilter(filterPropertyName, filterValue, filterMethod, XeroURLBuilder.FilterOperator.AND, False)
                url.OrderBy = orderBy
                Dim response As XmlDocument = Read(url.ToString)
                If response IsNot Nothing Then
                    Result.LoadXml(response)
                End If
            End If


        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetContactsList"), "", True)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Builds the query from any number of prepared filters; with none, the plain Contacts URL is
    ''' read.
    ''' </summary>
    Public Function GetContactsList(orderBy As String, ParamArray filters() As XeroURLBuilder.Filter) As XeroContactList
        Dim Result As New XeroContactList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Contacts")
            url.OrderBy = orderBy
            url.Filters.AddRange(filters)

            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Result.LoadXml(response)
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetContactsList"), "", True)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Fetches one contact, or Nothing when the read fails.
    ''' </summary>
    Public Function GetContact(XeroContactID As String) As XeroContact
        Try
            Dim response As XmlDocument = Read(New XeroURLBuilder("Contacts", XeroContactID).ToString)
            If response IsNot Nothing Then
                Return New XeroContact(response)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetContact"), "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends a new contact and replaces the caller's object with the one parsed from the reply, so
    ''' the caller sees the record as the server stored it. A ContactID that is already set is
    ''' refused. isUpdate is passed to Write as isAddNew, so True sends PUT and False sends POST.
    ''' </summary>
    Public Function CreateContact(ByRef newContact As XeroContact, Optional isUpdate As Boolean = False) As Boolean
        Try
            If Not String.IsNullOrEmpty(newContact.ContactID) Then
                Throw New Exception("Xero contact record must not have the ContactID specified")
            End If
            xType = ""
            Dim ContactXML As String = "<Contacts>" &
                                       newContact.ToXml() &
                                       "</Contacts>"
            Dim response As String = Write(XeroURLBuilder.APIURL & "Contacts", ContactXML, isUpdate)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            newContact = New XeroContact(oDoc)
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("CreateContact"), newContact.ToXml(), False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a batch of contacts in one &lt;Contacts&gt; body and returns the list parsed from the
    ''' reply, with failedItems set to Nothing. When Write rethrows a RequestException, failedItems
    ''' is filled from the DataContractBase elements of the error body and Nothing is returned.
    ''' Other errors return Nothing and leave failedItems as it was.
    ''' </summary>
    Public Function CreateContacts(batch As XeroContactList, ByRef failedItems As XeroContactList) As XeroContactList
        Try
            Dim contactXML As String = "<Contacts>" & vbCrLf
            For Each _contact As XeroContact In batch
                contactXML &= _contact.ToXml() & vbCrLf
            Next
            contactXML &= vbCrLf & "</Contacts>"
            TraceMgr.LogComment(contactXML, FN("CreateContacts-xml"))
            Dim response As String = Write(XeroURLBuilder.APIURL & "Contacts", contactXML)
            TraceMgr.LogComment(response, FN("CreateContacts-resp"))
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            Dim newContactList As New XeroContactList(oDoc)

            failedItems = Nothing
            Return newContactList
        Catch ex As RequestException
            Try
                failedItems = New XeroContactList
                ' A failure while parsing the error body is ignored, leaving failedItems with
                ' whatever was loaded, possibly nothing.
                failedItems.LoadXml(ex.ResponseString, "//DataContractBase")
            Catch
            End Try
            Return Nothing
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("CreateContacts"), "Batch count: " + batch.Count.ToString(), False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends an existing contact and requires its ContactID. The reply is not read, so success
    ''' means only that the server accepted the request.
    ''' </summary>
    Public Function UpdateContact(contact As XeroContact) As Boolean
        Try
            If String.IsNullOrEmpty(contact.ContactID) Then
                Throw New Exception("No Contact ID")
            End If
            Dim contactXML As String = "<Contacts>" & contact.ToXml() & "</Contacts>"
            ' The body starts with "<Contacts>", so Write sends it as POST.
            Dim response As String = Write(XeroURLBuilder.APIURL & "Contacts", contactXML)
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("UpdateContact"), contact.ToXml(), False)
            Return False
        End Try
    End Function
#End Region

#Region "Invoices API"
    ''' <summary>
    ''' Gets invoices of one type, optionally for one contact. Unlike the contact methods, it logs
    ''' and then throws, both for a failed read and for any other error.
    ''' </summary>
    Public Function GetInvoiceList(InvoiceType As XeroInvoiceType, XeroContactID As String, Optional orderBy As String = "") As InvoiceList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Invoices")
            ' The enum member's name is sent as the Type value.
            url.AddFilter("Type", InvoiceType.ToString, XeroURLBuilder.FilterOperator.AND, True, False, True)
            url.OrderBy = orderBy
            Dim Result As New InvoiceList
            Dim response As XmlDocument
            ' A non-empty XeroContactID narrows the list to that contact's invoices of this Type.
            If XeroContactID <> "" Then
                url.AddFilter("Contact.ContactID", XeroContactID, XeroURLBuilder.FilterOperator.AND, False, True)
            End If
            response = Read(url.ToString)
            If response IsNot Nothing Then
                Result.LoadXml(response)
            Else
                ' Read returns Nothing after logging, so LastError holds the cause and is added to
                ' the message.
                Throw New Exception("Unable to load invoices. " + LastError)
            End If
            Return Result
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetInvoiceList"), "", False)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Fetches one invoice by the given identifier. The invoice is taken from the
    ''' Response/Invoices/Invoice path, so only the first match is used.
    ''' </summary>
    Public Function GetInvoice(XeroInvoiceIDOrInvoiceNumber As String) As XeroInvoice
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Invoices", XeroInvoiceIDOrInvoiceNumber)
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Return New XeroInvoice(response.SelectSingleNode("Response/Invoices/Invoice"))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetInvoice"), "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one invoice and replaces the caller's object with the first invoice in the reply.
    ''' isAddNew True sends PUT; otherwise POST is used.
    ''' </summary>
    Public Function SubmitInvoice(ByRef invoice As XeroInvoice, Optional isAddNew As Boolean = False) As Boolean
        Dim InvoiceXML As String = String.Empty
        Try
            InvoiceXML = ("<Invoices>" & invoice.ToXml() & "</Invoices>")
            Dim response As String = Write(New XeroURLBuilder("Invoices").ToString, InvoiceXML, isAddNew)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            invoice = New XeroInvoice(oDoc.SelectSingleNode("//Invoices/Invoice"))
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("SubmitInvoice"), InvoiceXML, False)
            Return False
        End Try
    End Function
#End Region

#Region "Payments API"
    ''' <summary>
    ''' Sends one payment. On success it stores the new PaymentID from the first Payment in the
    ''' reply and returns True.
    ''' </summary>
    Public Function AddPayment(payment As XeroPayment) As Boolean
        Try
            Dim paymentXML As String = "<Payments>" & payment.ToXml & "</Payments>"
            Dim response As String = Write(XeroURLBuilder.CreateString("Payments", ""), paymentXML)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            Dim nPayment As XmlNode = oDoc.SelectSingleNode("//Payments/Payment")
            PaymentID = (nPayment.SelectSingleNode("PaymentID").InnerText)
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("AddPayment"), "", False)
            _LastError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Manual Journals"
    ''' <summary>
    ''' Sends the journal XML built by the ManualJournal object; the reply is not read.
    ''' </summary>
    Public Function AddManualJournal(journal As ManualJournal) As Boolean
        Try
            Dim paymentXML As String = journal.CreateXml()
            Write(XeroURLBuilder.CreateString("ManualJournals", ""), paymentXML)
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("ManualJournal"), "", False)
            _LastError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Prepayment"
    ''' <summary>
    ''' Sends a bank transaction built for the given type and returns an ID string, or "" with
    ''' LastError set on failure.
    ''' </summary>
    Public Function AddBankDeposit(Deposit As BankDeposit, Optional iType As String = "RECEIVE") As String

        Try
            Dim DepositXML As String = Deposit.CreateXml(iType)

            Dim response As String = Write(XeroURLBuilder.CreateString("BankTransactions", ""), DepositXML)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            ' For the default "RECEIVE" type the reply is not searched and "NA" is returned. Any
            ' other type reads PrepaymentID from the first BankTransaction in the reply.
            If iType = "RECEIVE" Then
                DepositID = "NA"
                Return DepositID
            Else
                Dim nPrePayment As XmlNode = oDoc.SelectSingleNode("//BankTransactions/BankTransaction")
                DepositID = (nPrePayment.SelectSingleNode("PrepaymentID").InnerText)
                Return DepositID
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("BankTransactions"), "", False)
            _LastError = ex.Message
            Return ""
        End Try
    End Function
#End Region

#Region "Allocations PrePayment Function again in IIF(ELSE) within submit option."
    ''' <summary>
    ''' Sends a prepayment allocation and returns "Loaded" on success.
    ''' </summary>
    Public Function AllocatePrePmnt(PrePmnt As AllocatePmnt, CreditID As String) As String
        Try
            ' xCredID is a shared member of XeroURLBuilder and is set before the builder is
            ' created. The CreditID parameter here shadows this class's CreditID property, which
            ' is left unchanged. GetPayments clears the shared value again for its Prepayments
            ' query.
            XeroURLBuilder.xCredID = CreditID
            Dim AllocXML As String = PrePmnt.PrePayment()
            Dim response As String = Write(New XeroURLBuilder("Prepayments").ToString, AllocXML)
            Return "Loaded"
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("Allocations"), "", False)
            _LastError = ex.Message
            ' HandleRequestEx fills errString only when the failure was a WebException; otherwise
            ' it holds what an earlier failure left there, or Nothing.
            Return errString
        End Try
    End Function
#End Region

#Region "Allocations Credit Function"
    ''' <summary>
    ''' Sends a credit note allocation. Whether Write uses PUT depends on the body from
    ''' CreateAllocation starting with &lt;Allocations&gt; or &lt;Allocation&gt;.
    ''' </summary>
    Public Function AllocateCredit(Credit As CreateCreditNote, CreditID As String) As Boolean
        Try
            XeroURLBuilder.xCredID = CreditID
            Dim AllocXML As String = Credit.CreateAllocation()
            Dim response As String = Write(New XeroURLBuilder("Allocations").ToString, AllocXML)
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("Allocations"), "", False)
            _LastError = ex.Message
            Return False
        End Try
    End Function
#End Region


#Region "CreditNotes API"
    ''' <summary>
    ''' Sends a credit note built from the line array and count. On success it stores the
    ''' CreditNoteID of the first CreditNote in the reply in CreditID.
    ''' </summary>
    Public Function AddCreditNote(ByRef Credit As CreateCreditNote, CredLines(,) As String, lCount As Integer, Optional CredType As String = "ACCRECCREDIT") As Boolean
        Try
            Dim CreditNoteXml As String = Credit.CreateXml(CredType, CredLines, lCount)
            Dim response As String = Write(New XeroURLBuilder("CreditNotes").ToString, CreditNoteXml)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            Dim nCreditNote As XmlNode = oDoc.SelectSingleNode("//CreditNotes/CreditNote")
            CreditID = (nCreditNote.SelectSingleNode("CreditNoteID").InnerText)
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("CreditNotes"), "", False)
            _LastError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "PDF Download"
    ''' <summary>
    ''' Saves an invoice PDF to filePath, overwriting any file already there, and returns True. On
    ''' failure it logs with displayError set and returns False.
    ''' </summary>
    Public Function GetInvoicePdf(XeroInvoiceID As String, filePath As String) As Boolean
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Invoices", XeroInvoiceID)
            Using Stream As Stream = ReadPDF(url.ToString())
                If Stream Is Nothing Then
                    Throw New Exception("Unable to download invoice PDF from Xero")
                End If
                Using fileStream As New FileStream(filePath, FileMode.Create)
                    ' New Byte(32768) declares the upper bound, so the buffer holds 32769 bytes.
                    Dim buffer As Byte() = New Byte(32768) {}
                    Do
                        Dim count As Integer = Stream.Read(buffer, 0, buffer.Length)
                        ' Read returns 0 only at the end of the stream, and a partial read still
                        ' writes just count bytes.
                        If count <= 0 Then
                            Exit Do
                        End If
                        fileStream.Write(buffer, 0, count)
                    Loop
                End Using
                Return True
            End Using
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetInvoicePdf"), "", True)
            Return False
        End Try
    End Function
#End Region

#Region "Email Invoice"
    ''' <summary>
    ''' Asks the server to email an invoice by posting an empty body to the invoice URL plus
    ''' "/Email".
    ''' </summary>
    Public Function EmailInvoice(invoiceId As String) As Boolean
        Try
            Dim url As String = New XeroURLBuilder("Invoices", invoiceId).ToString & "/Email"
            ' An empty body makes xType "" in Write, so this is sent as POST.
            Dim emailRes As String = Write(url, String.Empty)
            Return True
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("EmailInvoice"), "invoiceId: " + invoiceId, False)
        End Try
        Return False
    End Function
#End Region

#Region "Quotes Pdf"
    ''' <summary>
    ''' Gets quotes for one contact. The ContactID is escaped and appended as a query string, and
    ''' failures are logged and rethrown as in GetInvoiceList.
    ''' </summary>
    Public Function GetQuoteList(xeroContactID As String) As QuoteList
        Try
            Dim url As String = New XeroURLBuilder("Quotes").ToString
            url = url & "?ContactID=" & Uri.EscapeDataString(xeroContactID)

            Dim result As New QuoteList
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                result.LoadXml(response)
            Else
                Throw New Exception("Unable to load quotes. " + LastError)
            End If
            Return result
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetQuoteList"), "", False)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fetches one quote from the Response/Quotes/Quote path, or Nothing with LastError set when
    ''' the read fails.
    ''' </summary>
    Public Function GetQuote(quoteID As String) As XeroQuote
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Quotes", quoteID)
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Return New XeroQuote(response.SelectSingleNode("Response/Quotes/Quote"))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetQuote"), "", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one quote with POST and replaces the caller's object with the first quote in the
    ''' reply; LastError is set on failure.
    ''' </summary>
    Public Function SubmitQuote(ByRef quote As XeroQuote) As Boolean
        Dim docXML As String = String.Empty
        Try
            docXML = ("<Quotes>" & quote.ToXml() & "</Quotes>")
            Dim response As String = Write(New XeroURLBuilder("Quotes").ToString, docXML, False)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            quote = New XeroQuote(oDoc.SelectSingleNode("//Quotes/Quote"))
            Return True
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("SubmitQuote"), docXML, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same streaming download as GetInvoicePdf, for a quote.
    ''' </summary>
    Public Function GetQuotePdf(quoteID As String, filePath As String) As Boolean
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Quotes", quoteID)
            Using Stream As Stream = ReadPDF(url.ToString())
                If Stream Is Nothing Then
                    Throw New Exception("Unable to download quote PDF from Xero")
                End If
                Using fileStream As New FileStream(filePath, FileMode.Create)
                    Dim buffer As Byte() = New Byte(32768) {}
                    Do
                        Dim count As Integer = Stream.Read(buffer, 0, buffer.Length)
                        If count <= 0 Then
                            Exit Do
                        End If
                        fileStream.Write(buffer, 0, count)
                    Loop
                End Using
                Return True
            End Using
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetQuotePdf"), "", True)
            Return False
        End Try
    End Function
#End Region

#Region "Purchase Orders"
    ''' <summary>
    ''' Gets all purchase orders with one request, or an empty list on failure.
    ''' </summary>
    Public Function GetPurchaseOrderList() As PurchaseOrderList
        Dim Result As New PurchaseOrderList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("PurchaseOrders")
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Result.LoadXml(response)
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetPurchaseOrderList"), "", False)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Gets purchase orders in a date range page by page, merging each page into one list; errors
    ''' are rethrown to the caller.
    ''' </summary>
    Private Function GetPurchaseOrderList(dateFrom As DateTime, dateTo As DateTime) As PurchaseOrderList
        Try
            Dim Result As New PurchaseOrderList

            Dim url As XeroURLBuilder = New XeroURLBuilder("PurchaseOrders")

            Dim page As Integer = 1

            While True
                ' The range and the page number are sent as HTTP headers through Read2, with the
                ' dates in DateFilterFormat.
                Dim response As XmlDocument = Read2(url.ToString, {"DateFrom", "DateTo", "page"}, {dateFrom.ToString(DateFilterFormat), dateTo.ToString(DateFilterFormat), page.ToString()})
                ' Only an empty first page is an error; a Nothing on a later page is passed on to
                ' LoadXml.
                If response Is Nothing AndAlso page = 1 Then
                    Throw New Exception("Unable to load purchase order, no data returned")
                End If

                Dim newList As New PurchaseOrderList
                newList.LoadXml(response)
                Result.Load(newList, True)

                ' A page with fewer than 100 orders is taken as the last one. For example, 250
                ' orders arrive as pages of 100, 100 and 50, and the loop stops after page 3. If
                ' the total is an exact multiple of 100, one further page is requested.
                If newList.Count < 100 Then
                    Exit While
                End If

                page = page + 1
            End While

            Return Result

        Catch
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Fetches one purchase order, or Nothing with LastError set when the read fails.
    ''' </summary>
    Public Function GetPurchaseOrder(XeroPurchaseOrderID As String) As XeroPurchaseOrder
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("PurchaseOrders", XeroPurchaseOrderID)
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Return New XeroPurchaseOrder(response.SelectSingleNode("Response/PurchaseOrders/PurchaseOrder"))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetPurchaseOrder"), "", False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends one purchase order with POST and replaces the caller's object with the first purchase
    ''' order in the reply.
    ''' </summary>
    Public Function SubmitPurchaseOrder(ByRef purchaseOrder As XeroPurchaseOrder) As Boolean
        Try
            Dim purchaseOrderXML As String = ("<PurchaseOrders>" & purchaseOrder.ToXml() & "</PurchaseOrders>")
            Dim response As String = Write(New XeroURLBuilder("PurchaseOrders").ToString, purchaseOrderXML, False)
            Dim oDoc As New XmlDocument
            oDoc.LoadXml(response)
            purchaseOrder = New XeroPurchaseOrder(oDoc.SelectSingleNode("//PurchaseOrders/PurchaseOrder"))
            Return True
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("SubmitPurchaseOrder"), purchaseOrder.ToXml(), False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same streaming download as GetInvoicePdf, for a purchase order; here True is returned after
    ''' both streams are closed.
    ''' </summary>
    Public Function GetPurchaseOrderPdf(XeroPurchaseOrderID As String, filePath As String) As Boolean
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("PurchaseOrders", XeroPurchaseOrderID)
            Using Stream As Stream = ReadPDF(url.ToString())
                If Stream Is Nothing Then
                    Throw New Exception("Unable to download purchase order PDF from Xero")
                End If
                Using fileStream As New FileStream(filePath, FileMode.Create)
                    Dim buffer As Byte() = New Byte(32768) {}
                    Dim count As Integer
                    Do
                        count = Stream.Read(buffer, 0, buffer.Length)
                        If count <= 0 Then
                            Exit Do
                        End If
                        fileStream.Write(buffer, 0, count)
                    Loop
                End Using
            End Using
            Return True
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetPurchaseOrderPdf"), "", True)
            Return False
        End Try
    End Function
#End Region

#Region "Items API"
    ''' <summary>
    ''' Gets items sorted by Code unless another field is given, or an empty list on failure.
    ''' </summary>
    Public Function GetItems(Optional orderBy As String = "Code") As ItemList
        Dim Result As New ItemList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Items")
            url.OrderBy = orderBy
            Dim response As XmlDocument = Read(url.ToString)
            If response IsNot Nothing Then
                Result.LoadXml(response)
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetItems"), "", False)
        End Try
        Return Result
    End Function

#End Region

#Region "Tracking Categories API"
    ''' <summary>
    ''' Gets tracking categories; a failure leaves the empty list and sets LastError.
    ''' </summary>
    Public Function GetTrackingCategories() As TrackingCategoryList
        Dim Result As New TrackingCategoryList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("TrackingCategories")
            Dim response As XmlDocument = Read(url.ToString)
            Result.LoadXml(response)
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetTrackingCategories"), "", False)
        End Try
        Return Result
    End Function

#End Region

#Region "Branding theme"
    ''' <summary>
    ''' Gets branding themes. The list is rebuilt from the reply only when Read returned a document;
    ''' otherwise the empty list is returned.
    ''' </summary>
    Public Function GetBrandingThemes() As BrandingThemeList
        Dim Result As New BrandingThemeList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("BrandingThemes")
            Dim oDoc = Read(url.ToString)
            If oDoc IsNot Nothing Then
                Result = New BrandingThemeList(oDoc)
            End If
        Catch ex As Exception
            TraceMgr.LogException(ex, FN("GetBrandingThemes"), "", False)
        End Try
        Return Result
    End Function
#End Region


#Region "Get Currrency DEFAULT"
    ''' <summary>
    ''' Gets currencies, starting from an empty object that is replaced by one built from the reply.
    ''' </summary>
    Public Function GetCurrencies() As XeroCurrencies
        Dim Result As New XeroCurrencies
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Currencies")
            Dim response As XmlDocument = Read(url.ToString)
            Result = New XeroCurrencies(response)
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetCurrencies"), "", False)
        End Try
        Return Result
    End Function
#End Region

#Region "PTP recon file / bank transactions "
    ''' <summary>
    ''' Parameterless form that calls the two-string overload below with empty strings, which adds
    ''' no filter, so all bank transactions are requested.
    ''' </summary>
    Public Function GetBankTrans() As Object
        Return GetBankTrans("", "")
    End Function
#End Region

#Region "Accounts API"

    ''' <summary>
    ''' Gets all accounts, or an empty list with LastError set on failure.
    ''' </summary>
    Public Function GetAccounts() As AccountList
        Dim Result As New AccountList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Accounts")
            Dim response As XmlDocument = Read(url.ToString)
            Result.LoadXml(response)
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetAccounts"), "", False)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the description of the overpayment
    ''' </summary>
    ''' <returns></returns>
    Public Function GetPaymentDetails(Optional ByVal filterValue As String = "") As String
        ' Reads one overpayment by putting filterValue in the resource path. It returns the text
        ' of a Description element, or Nothing when none is found or the reply could not be read.
        Dim url As XeroURLBuilder = New XeroURLBuilder("Overpayments/" & filterValue & "")
        Dim response As XmlDocument = Read(url.ToString)
        Dim nodeList As XmlNodeList
        Dim node As XmlNode
        Dim returnData As String = Nothing
        Try
            nodeList = response.GetElementsByTagName("Description")
            ' Each match overwrites returnData, so with several Description elements the last one
            ' wins.
            For Each node In nodeList
                returnData = node.InnerText
            Next
        Catch ex As Exception

        End Try
        Return returnData
    End Function

    ''' <summary>
    ''' Reads a payment list from the endpoint chosen by RunType: "Payments", "Prepayments",
    ''' "CustDeposit", or BankTransactions for any other non-empty value. An empty RunType returns
    ''' Nothing without sending a request; otherwise a list is returned, empty when the request
    ''' failed.
    ''' </summary>
    Public Function GetPayments(Optional ByVal filterValue As String = "", Optional ByVal filterPropertyName As String = "", Optional ByVal RunType As String = "", Optional ByVal PaymentsGoingTo As String = "") As PaymentList
        Dim Result As New PaymentList
        If RunType = "" Then
        Else
            Try
                If RunType = "Payments" Then
                    Dim url As XeroURLBuilder = New XeroURLBuilder("Payments")
                    url.AddFilter(filterPropertyName, filterValue, XeroURLBuilder.FilterOperator.AND, False, False, True)
                    Dim response As XmlDocument = Read(url.ToString)
                    Result.LoadXml(response)
                ElseIf RunType = "Prepayments" Then
                    ' Clears the shared xCredID that AllocatePrePmnt and AllocateCredit set, so no
                    ' credit ID from an earlier allocation is still held when this builder is
                    ' created.
                    XeroURLBuilder.xCredID = ""
                    Dim url As XeroURLBuilder = New XeroURLBuilder("Prepayments")
                    url.AddFilter(filterPropertyName, filterValue, XeroURLBuilder.FilterOperator.AND, False, False, True)
                    Dim response As XmlDocument = Read(url.ToString)
                    ' Prepayment and deposit replies are parsed with LoadXmlPre, which also
                    ' receives PaymentsGoingTo.
                    Result.LoadXmlPre(response, PaymentsGoingTo)
                ElseIf RunType = "CustDeposit" Then
                    Dim url As XeroURLBuilder = New XeroURLBuilder("CustDeposit")
                    url.AddFilter(filterPropertyName, filterValue, XeroURLBuilder.FilterOperator.AND, False, False, True)
                    Dim response As XmlDocument = Read(url.ToString)
                    Result.LoadXmlPre(response, PaymentsGoingTo)
                Else   ' prepayments in Bank Trans API effective Oct 2021 instead of old API
                    Dim url As XeroURLBuilder = New XeroURLBuilder("BankTransactions")
                    url.AddFilter(filterPropertyName, filterValue, XeroURLBuilder.FilterOperator.AND, False, False, True)
                    Dim response As XmlDocument = Read(url.ToString)
                    Result.LoadBankXml(response)
                End If
            Catch ex As Exception
                _LastError = ex.Message
                TraceMgr.LogException(ex, FN("Payments"), "", False)
            End Try
            Return Result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets bank transactions, filtered only when a property name is given, or an empty list with
    ''' LastError set on failure.
    ''' </summary>
    Public Function GetBankTrans(Optional ByVal filterValue As String = "", Optional ByVal filterPropertyName As String = "") As PaymentList
        Dim Result As New PaymentList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("BankTransactions")
            If filterPropertyName <> "" Then url.AddFilter(filterPropertyName, filterValue, XeroURLBuilder.FilterOperator.AND, False, False, True)
            Dim response As XmlDocument = Read(url.ToString)
            Result.LoadBankXml(response)
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("BankTransactions"), "", False)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Gets accounts of one type, sending the enum member's name as the Type filter value.
    ''' </summary>
    Public Function GetAccounts(accountType As XeroAccountType) As AccountList
        Dim Result As New AccountList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("Accounts")
            url.AddFilter("Type", accountType.ToString, XeroURLBuilder.FilterOperator.AND, True, False, True)
            Dim response As XmlDocument = Read(url.ToString)
            Result.LoadXml(response)
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetAccounts"), "", False)
        End Try
        Return Result
    End Function
#End Region

    ''' <summary>
    ''' Gets all tax rates, or an empty list with LastError set on failure.
    ''' </summary>
    Public Function GetTaxRates() As TaxRateList
        Dim Result As New TaxRateList
        Try
            Dim url As XeroURLBuilder = New XeroURLBuilder("TaxRates")
            Dim response = Read(url.ToString)
            Result.LoadXml(response)
        Catch ex As Exception
            _LastError = ex.Message
            TraceMgr.LogException(ex, FN("GetTaxRates"), "", False)
        End Try
        Return Result
    End Function

End Class
