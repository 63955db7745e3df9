' Wraps a remote HTTP API. It first obtains a bearer token, then reads paged record sets and
' creates, updates, assigns, suspends and deletes access levels, cards, units and users. GetToken
' stores the token and its expiry time on the instance. Every later data call goes through the
' private IssueRequest, which sends that token as a Bearer header to a URL built from the base
' address given to the constructor. IssueRequest returns a two-item list of response body and
' status text, and each public method turns that pair into its own result: a server result code, a
' negative error code, a filled list or Nothing. The data methods therefore depend on a successful
' GetToken, while GetEndpoints uses Basic credentials and can run before it.
Imports System.Net
Imports Newtonsoft.Json


''' <summary>
''' One instance holds one base address and at most one current token, so every call made through it
''' goes to the same site with the same credentials.
''' </summary>
Public Class ApiManager
    ''' <summary>
    ''' Base address that is prefixed to every data path. It is set once by the constructor and
    ''' never reassigned afterwards.
    ''' </summary>
    Private Property APISiteURL As String
    Private Property LogManager As LogManager
    ''' <summary>
    ''' Written only when GetToken succeeds and read by every IssueRequest call. A failed GetToken
    ''' leaves any earlier token in place.
    ''' </summary>
    Private Property AuthToken As String
    ''' <summary>
    ''' Local time after which the token should be treated as expired, already moved 15 seconds
    ''' ahead of the server's stated lifetime. Nothing in this class reads it.
    ''' </summary>
    Public TokenExpires As DateTime

    ''' <summary>
    ''' Only stores its arguments. No request is made until a method is called.
    ''' </summary>
    Public Sub New(apiSiteUrl As String, logManager As LogManager)
        Me.APISiteURL = apiSiteUrl
        Me.LogManager = logManager
    End Sub

    ''' <summary>
    ''' POSTs a form body to BaseURL plus "/v2/authtoken" with Basic credentials, then stores
    ''' access_token and the computed expiry on the instance. It returns 0 on success. It returns
    ''' the negated HTTP status when the error body parses (401 gives -401), and -1 when the error
    ''' body cannot be read or parsed, including when no response came back at all. It returns -2
    ''' for other failures after the body was sent and -3 when the body could not be sent. BaseURL
    ''' is used here instead of the constructor's address.
    ''' </summary>
    Public Function GetToken(ByVal SiteKeyOnly As Boolean, ByVal SiteKey As String, ByVal ClientID As String, ByVal APIKey As String, ByVal BaseURL As String, ByVal SiteCode As String, ByVal SiteUsername As String, ByVal SitePassword As String) As Integer
        Dim TokenURL As String
        TokenURL = BaseURL & "/v2/authtoken"
        ' Basic credentials are the UTF-8 bytes of "ClientID:APIKey" in base64. For ClientID "a"
        ' and APIKey "b" the header value becomes "Basic YTpi".
        Dim archiveData As Byte() = System.Text.Encoding.UTF8.GetBytes(ClientID & ":" & APIKey)
        Dim byte64encoded As String = Convert.ToBase64String(archiveData)
        Dim request As HttpWebRequest
        request = WebRequest.Create(TokenURL)
        request.UserAgent = "BridgeApp/1.38"
        ' Debug.Print is compiled only into debug builds, so this writes the request's timeout to
        ' the debug output there and does nothing in release builds.
        System.Diagnostics.Debug.Print(request.Timeout)

        Dim MyRequData As String
        If SiteKeyOnly = True Then
            ' SiteKey is placed into the form body as it is, so it must not contain "&" or "=".
            MyRequData = "grant_type=client_credentials&site_key=" & SiteKey

        Else
            ' The operator credentials are the three values joined with colons, then base64
            ' encoded in the same way as the client credentials.
            Dim operTokenData As Byte() = System.Text.Encoding.UTF8.GetBytes(SiteCode & ":" & SiteUsername & ":" & SitePassword)
            Dim operToken As String = Convert.ToBase64String(operTokenData)

            ' Base64 text can contain "+", "/" and "=", which carry meaning in a form body, so the
            ' operator token is percent-escaped before it is appended.
            MyRequData = "grant_type=client_credentials" & "&site_key=" & SiteKey & "&oper_token=" & Uri.EscapeDataString(operToken)
        End If

        ' Basic credentials go in the header, while the site key and operator token travel in the
        ' form body.
        request.Headers.Add("Authorization: Basic " & byte64encoded)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        ' This is the body's character count. StreamWriter writes UTF-8, so it equals the byte
        ' count only while every character is ASCII, which base64 and percent-escaped text always
        ' are.
        request.ContentLength = MyRequData.Length
        Try
            ' Closing the writer sends the body. A failure here or in GetRequestStream, such as an
            ' unreachable host, goes straight to the outer Catch and returns -3.
            Dim streamWriter As New System.IO.StreamWriter(request.GetRequestStream())
            streamWriter.Write(MyRequData)
            streamWriter.Close()
            Try
                ' GetResponse throws a WebException for error statuses, which moves control to the
                ' handler below instead of the token parsing.
                Dim reader As New System.IO.StreamReader(request.GetResponse().GetResponseStream())
                Dim responseData As String = reader.ReadToEnd()
                reader.Close()
                ' Only access_token and expires_in are read from the parsed reply. A body that is
                ' not JSON, or is the literal null, throws here or on the next line and ends in
                ' the -2 branch.
                Dim MyToken = JsonConvert.DeserializeObject(Of clsAuthToken)(responseData)
                Me.AuthToken = MyToken.access_token
                LogManager.LogDebug("Token Received")
                ' Fifteen seconds are taken off the lifetime so the token counts as expired
                ' slightly early. An expires_in of 3600 puts TokenExpires 3585 seconds after the
                ' current local time.
                Dim MyExpiresInterval As TimeSpan = TimeSpan.FromSeconds(MyToken.expires_in - 15)
                TokenExpires = Now().Add(MyExpiresInterval)
            Catch exi As WebException
                ' Using closes the error response when the block ends. When the exception carries
                ' no response, respsEx is Nothing, the next read throws, and the inner Catch turns
                ' that into -1.
                Using respsEx As WebResponse = exi.Response
                    Try
                        Dim readerEx As New System.IO.StreamReader(respsEx.GetResponseStream())
                        Using readerEx
                            Dim responseDataEx As String = readerEx.ReadToEnd()
                            ' Only error_description is used from the error body. A body that is
                            ' not JSON, or that deserializes to Nothing, makes this or the next
                            ' line throw, which gives -1.
                            Dim RequestError = JsonConvert.DeserializeObject(Of clsRequestError)(responseDataEx)
                            LogManager.LogError("MyError=" & RequestError.error_description)
                            ' The status is negated so it cannot be mistaken for the 0 success
                            ' value. A 400 reply returns -400.
                            Return -CInt(CType(exi.Response, HttpWebResponse).StatusCode)
                        End Using

                    Catch exi2 As Exception
                        LogManager.LogError("ex2.Message=" & exi2.Message)
                        Return -1
                    End Try
                End Using

            Catch ex As Exception
                ' Reached by non-web failures after the body was sent, such as a success body that
                ' does not parse or that has no token object.
                LogManager.LogError("ex.Message=" & ex.Message)
                Return -2
            End Try
        Catch ex4 As Exception
            LogManager.LogError("GetToken Failed, ex.Message=" & ex4.Message)
            Return -3
        End Try
        ' Reached only when none of the Catch blocks returned, that is, after the token and expiry
        ' were stored.
        GetToken = 0
    End Function

    ''' <summary>
    ''' GETs BaseURL plus "/v2/sites/getendpoints/" and the site key, using the same Basic
    ''' credentials as GetToken and no bearer token. It returns the SLSyncAPIEndpoint value, or
    ''' Nothing when the body is the JSON literal null. It returns "" when a WebException occurs.
    ''' Other exceptions, such as a body that is not JSON, are not caught here and reach the caller.
    ''' </summary>
    Public Function GetEndpoints(ByVal SiteKey As String, ByVal ClientID As String, ByVal APIKey As String, ByVal BaseURL As String) As String
        Dim EndpointsURL As String
        ' SiteKey is appended to the path without escaping, so any "/" or "?" in it changes the
        ' URL that is requested.
        EndpointsURL = BaseURL & "/v2/sites/getendpoints/" & SiteKey
        Dim archiveData As Byte() = System.Text.Encoding.UTF8.GetBytes(ClientID & ":" & APIKey)
        Dim byte64encoded As String = Convert.ToBase64String(archiveData)

        Dim request As HttpWebRequest = WebRequest.Create(EndpointsURL)
        request.UserAgent = "BridgeApp/1.38"


        request.Headers.Add("Authorization: Basic " & byte64encoded)
        request.Method = "GET"


        Try
            Dim reader As New System.IO.StreamReader(request.GetResponse().GetResponseStream())
            Dim responseData As String = reader.ReadToEnd()
            reader.Close()
            Dim MyEndpoint = JsonConvert.DeserializeObject(Of clsEndpoint)(responseData)
            ' The ?. operator keeps a null body from throwing here and in the return below.
            LogManager.LogDebug("Endpoint URL Received: " & MyEndpoint?.SLSyncAPIEndpoint)
            Return MyEndpoint?.SLSyncAPIEndpoint
        Catch ex As WebException
            ' Closing the error response releases its connection. The ?. operator covers failures
            ' that produced no response at all.
            ex.Response?.Close()
            LogManager.LogError("ex.Message=" & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces the contents of AccessLevelList with every access level, fetched page by page from
    ''' "/v2/accesslevels/mod/0.0/" plus a start id that begins at 0. The first element of each page
    ''' carries NextStartId, which becomes the next start id. The loop ends on an empty or "null"
    ''' body (any failed request yields an empty body), on a start id that does not advance, on a
    ''' page whose size is not a multiple of 100, or on a logged exception. Pages read before the
    ''' stop stay in the list.
    ''' </summary>
    Public Function GetAllAccessLevels(AccessLevelList As List(Of clsAccessLevelElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        AccessLevelList.Clear()

        ' Each pass sends exactly one request, and ContinueLoop is the only exit, so every stop
        ' condition below has to clear it.
        Do While ContinueLoop
            Try
                'AccessLevels
                result = IssueRequest(APISiteURL & "/v2/accesslevels/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                ' "And" evaluates both sides without short-circuiting, which is harmless here. The
                ' "null" test covers a body that is the JSON literal null.
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyAccessLevelElements = JsonConvert.DeserializeObject(Of List(Of clsAccessLevelElements))(result(0))
                    ' An empty array "[]" passes the test above but has no element 0, so indexing
                    ' throws and the Catch ends the loop with a logged error.
                    Dim MyElement As clsAccessLevelElements = MyAccessLevelElements(0)
                    ' This keeps a server that returns the same or an earlier start id from making
                    ' the loop refetch one page forever. The current page is still added before
                    ' the loop ends.
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    AccessLevelList.AddRange(MyAccessLevelElements)
                    StartID = MyElement.NextStartId
                    ' Full pages hold 100 records, so any remainder marks the last page: 100
                    ' records keeps going, 37 stops. A final page of exactly 100 or 200 records
                    ' costs one more request before a stop condition ends the loop.
                    Dim iCount As Integer = MyAccessLevelElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                ' Exceptions include the NullReferenceException that IssueRequest lets through
                ' when a request gets no response at all, so a lost connection ends paging here.
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        LogManager.LogDebug(String.Format("{0} Records Retrieved", AccessLevelList.Count))
        ' Always the empty string, so callers learn the outcome only from the list and the log.
        Return ""
    End Function

    ''' <summary>
    ''' In preview mode it only logs and returns 0, with no request and no change to the list.
    ''' Otherwise it creates an access level for the time zone id. When the server's result code is
    ''' positive, it adds a matching element to AccessLevelList so the list reflects the new level
    ''' without another GetAllAccessLevels. The result code is returned unchanged, including the
    ''' negative error codes from APIAccessLevelAdd.
    ''' </summary>
    Public Function AddAccessLevel(AccessLevelList As List(Of clsAccessLevelElements), IsPreviewMode As Boolean, TimeZoneID As Integer) As Integer
        If IsPreviewMode = True Then
            LogManager.LogDebug(String.Format("Preview - Adding Timezone {0}", TimeZoneID))
            Return 0
            'If in preview mode, pretend this was added
        End If
        'Create the Access level
        Dim MyAccessLevel As New clsAPIAccessLevel
        'Name the Access leve by the Timezone ID.
        MyAccessLevel.AccessLevelDescription = String.Format("Interface Level {0}", TimeZoneID)


        MyAccessLevel.InterfaceZone = TimeZoneID

        Dim MyAccessLevelID As Integer = APIAccessLevelAdd(MyAccessLevel)
        ' Only a positive code is treated as the new level's id. Zero and the negative error codes
        ' leave the list as it was.
        If MyAccessLevelID > 0 Then
            'Successfully added new Access Level - add it to the List
            Dim NewAccessLevel As New clsAccessLevelElements
            ' Only ObjectID and InterfaceZone are set on the added element. Its other properties
            ' keep their defaults, including NextStartId.
            NewAccessLevel.ObjectID = MyAccessLevelID
            NewAccessLevel.InterfaceZone = MyAccessLevel.InterfaceZone
            AccessLevelList.Add(NewAccessLevel)
        End If
        Return MyAccessLevelID

    End Function

    ''' <summary>
    ''' Uses the same paging rules as GetAllAccessLevels on "/v2/users/mod/0.0/", clearing and then
    ''' filling UserList.
    ''' </summary>
    Public Function GetAllUsers(UserList As List(Of clsUserElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        UserList.Clear()

        ' Running total of records across pages. Because the list is cleared first, it ends equal
        ' to UserList.Count.
        Dim iCount2 As Integer = 0
        Do While ContinueLoop
            Try
                'Users
                result = IssueRequest(APISiteURL & "/v2/users/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyUserElements = JsonConvert.DeserializeObject(Of List(Of clsUserElements))(result(0))
                    ' NextStartId is read from the first user of the page only. The later
                    ' elements' values are ignored for paging.
                    Dim MyElement As clsUserElements = MyUserElements(0)
                    iCount2 = iCount2 + MyUserElements.Count
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    UserList.AddRange(MyUserElements)
                    StartID = MyElement.NextStartId
                    ' A page of 250 gives 50 and stops, while 100 or 300 gives 0 and requests the
                    ' next start id.
                    Dim iCount As Integer = MyUserElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        ' The logged figure counts every page added, including the last one that stopped the loop.
        LogManager.LogDebug(String.Format("{0} Records Retrieved", iCount2))
        Return ""
    End Function


    ''' <summary>
    ''' Uses the same paging rules as GetAllAccessLevels on "/v2/units/mod/0.0/", clearing and then
    ''' filling UnitList.
    ''' </summary>
    Public Function GetAllUnits(UnitList As List(Of clsUnitElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        UnitList.Clear()

        Do While ContinueLoop
            Try
                'Units
                result = IssueRequest(APISiteURL & "/v2/units/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyUnitElements = JsonConvert.DeserializeObject(Of List(Of clsUnitElements))(result(0))
                    ' An empty JSON array throws at this index, and the Catch below ends the loop
                    ' with whatever units were already added.
                    Dim MyElement As clsUnitElements = MyUnitElements(0)
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    UnitList.AddRange(MyUnitElements)
                    ' The start id advances before the page-size check, so it does not matter
                    ' which of the two conditions ends the loop.
                    StartID = MyElement.NextStartId
                    Dim iCount As Integer = MyUnitElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        LogManager.LogDebug(String.Format("{0} Records Retrieved", UnitList.Count))
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same paging rules as GetAllAccessLevels on "/v2/cards/mod/0.0/", clearing and then
    ''' filling CardList.
    ''' </summary>
    Public Function GetAllCards(CardList As List(Of clsCardElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        CardList.Clear()

        Do While ContinueLoop
            Try
                'Cards
                result = IssueRequest(APISiteURL & "/v2/cards/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyCardElements = JsonConvert.DeserializeObject(Of List(Of clsCardElements))(result(0))
                    Dim MyElement As clsCardElements = MyCardElements(0)
                    ' A start id that stays the same or goes back stops the loop after this page
                    ' is added, so a repeated page appears in CardList only once more.
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    CardList.AddRange(MyCardElements)
                    StartID = MyElement.NextStartId
                    Dim iCount As Integer = MyCardElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                ' Whatever cards were read before the exception stay in CardList, so a partial
                ' list can follow a logged error.
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        LogManager.LogDebug(String.Format("{0} Records Retrieved", CardList.Count))
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same paging rules as GetAllAccessLevels on "/v2/userstounits/mod/0.0/", clearing
    ''' and then filling UserToUnitList.
    ''' </summary>
    Public Function GetAllUserToUnits(UserToUnitList As List(Of clsUserToUnitElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        UserToUnitList.Clear()

        Do While ContinueLoop
            Try
                'UserToUnits
                result = IssueRequest(APISiteURL & "/v2/userstounits/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                ' A failed request leaves result(0) empty, so an HTTP error ends paging here
                ' without any log entry. The status in result(1) is not examined.
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyUserToUnitElements = JsonConvert.DeserializeObject(Of List(Of clsUserToUnitElements))(result(0))
                    Dim MyElement As clsUserToUnitElements = MyUserToUnitElements(0)
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    UserToUnitList.AddRange(MyUserToUnitElements)
                    StartID = MyElement.NextStartId
                    Dim iCount As Integer = MyUserToUnitElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        LogManager.LogDebug(String.Format("{0} Records Retrieved", UserToUnitList.Count))
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same paging rules as GetAllAccessLevels on "/v2/cardstounits/mod/0.0/", clearing
    ''' and then filling CardToUnitList.
    ''' </summary>
    Public Function GetAllCardToUnits(CardToUnitList As List(Of clsCardToUnitElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        CardToUnitList.Clear()

        Do While ContinueLoop
            Try
                'CardToUnits
                result = IssueRequest(APISiteURL & "/v2/cardstounits/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyCardToUnitElements = JsonConvert.DeserializeObject(Of List(Of clsCardToUnitElements))(result(0))
                    Dim MyElement As clsCardToUnitElements = MyCardToUnitElements(0)
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    CardToUnitList.AddRange(MyCardToUnitElements)
                    StartID = MyElement.NextStartId
                    ' Only the size of the returned page is tested, never the total, so a server
                    ' page size other than 100 would end the loop after the first page.
                    Dim iCount As Integer = MyCardToUnitElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        LogManager.LogDebug(String.Format("{0} Records Retrieved", CardToUnitList.Count))
        Return ""
    End Function

    ''' <summary>
    ''' Serializes the access level to JSON with null properties left out and POSTs it to
    ''' "/v2/accesslevels". It returns the server's ResultCode when the body is not empty, -400 for
    ''' HTTP 400, and -10001 for any other failure status or an empty success body. It returns
    ''' -10000 when an exception is caught, for example a body that does not parse. The card, unit,
    ''' user and processing methods below map results the same way, except where noted.
    ''' </summary>
    Public Function APIAccessLevelAdd(ByVal AccessLevelInfo As clsAPIAccessLevel) As Integer
        Try
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            ' With null values ignored, properties that are Nothing are left out of the JSON
            ' instead of being sent as null.
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(AccessLevelInfo, jset)
            Dim MyParams As List(Of String)

            ' Inside IssueRequest, payload.Length serves only as a flag that a body exists. The
            ' header length comes from the UTF-8 byte count instead.
            MyParams = IssueRequest(APISiteURL & "/v2/accesslevels", AuthToken, "POST", payload.Length, payload)

            ' IssueRequest leaves the body empty on any WebException, so a non-empty body means
            ' the request succeeded.
            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", AccessLevelInfo.AccessLevelDescription, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", AccessLevelInfo.AccessLevelDescription, MyParams(1)))
                ' MyParams(1) holds the status as text, so the test compares against the string
                ' "400". An empty success body reaches this point with "" and returns -10001.
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", AccessLevelInfo.AccessLevelDescription, ex.Message))

        End Try
        ' Reached only after the Catch, because both branches of the Try return.
        Return -10000

    End Function

    ''' <summary>
    ''' Fills in missing validity dates, then POSTs the card to "/v2/cards" and maps the reply in
    ''' the same way as APIAccessLevelAdd. The default dates are assigned to CardInfo's own
    ''' properties before it is serialized.
    ''' </summary>
    Public Function APICardAdd(ByVal CardInfo As clsAPICard) As Integer
        Try
            ' A missing ValidAfter becomes 1 January 2019 and a missing ExpiresOn becomes 31
            ' December 2035, so both dates are present in every payload.
            If CardInfo.ValidAfter Is Nothing Then
                CardInfo.ValidAfter = New Date(2019, 1, 1)
            End If
            If CardInfo.ExpiresOn Is Nothing Then
                CardInfo.ExpiresOn = New Date(2035, 12, 31)
            End If
            ' These settings leave NullValueHandling at its default, so unlike the other writers
            ' here, null properties are sent as JSON null instead of being left out.
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            Dim payload As String = JsonConvert.SerializeObject(CardInfo, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/cards", AuthToken, "POST", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("CardID={0},ResultCode={1},ResultDesc={2}", CardInfo.CardNumber, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("CardID={0},WebException={1}", CardInfo.CardNumber, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("CardID={0},ex.Message={1}", CardInfo.CardNumber, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' PUTs the card to "/v2/cards/" plus CardID, with null properties left out, so only the
    ''' properties that are set are sent. No default dates are filled in here.
    ''' </summary>
    Public Function APICardUpdate(ByVal CardID As Integer, ByVal CardInfo As clsAPICard) As Integer
        Try
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(CardInfo, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/cards/" & CardID.ToString, AuthToken, "PUT", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("CardID={0},ResultCode={1},ResultDesc={2}", CardID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("CardID={0},WebException={1}", CardID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("CardID={0},ex.Message={1}", CardID, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' PUTs to "/v2/cards/{CardID}/tounits/{UnitID}" without a body. CLength keeps its default of
    ''' 0, so IssueRequest sends ContentLength 0 and never opens a request stream.
    ''' </summary>
    Public Function APICardAssignToUnit(ByVal CardID As Integer, ByVal UnitID As Integer) As Integer
        Try
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/cards/" & CardID.ToString & "/tounits/" & UnitID.ToString, AuthToken, "PUT")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("CardID={0},UnitID={1},ResultCode={2},ResultDesc={3}", CardID, UnitID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("CardID={0},UnitID={1},WebException={2}", CardID, UnitID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("CardID={0},UnitID={1},ex.Message={2}", CardID, UnitID, ex.Message))

        End Try
        Return -10000
    End Function

    ''' <summary>
    ''' GETs the cards of one user and returns them as a list, or Nothing on a failure status or an
    ''' exception. A "null" body deserializes to Nothing, and the Count in the log then throws, so
    ''' that case also returns Nothing through the Catch. Callers therefore have to test for
    ''' Nothing, not only for an empty list.
    ''' </summary>
    Public Function APICardsGetByUserID(ByVal UserID As Integer) As List(Of clsCardElements)
        Try

            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/users/" & UserID.ToString & "/cards", AuthToken, "GET")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of List(Of clsCardElements))(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCount={1}", UserID, RequestResults.Count))
                Return RequestResults
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", UserID, MyParams(1))) ''Failed to find cards due to the error above so give no cards.
                Return Nothing
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", UserID, ex.Message))
            Return Nothing
        End Try

    End Function

    Public Function APICardRemove(ByVal CardID As Integer) As Integer
        Try
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/cards/" & CardID.ToString, AuthToken, "DELETE")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", CardID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", CardID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", CardID, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' POSTs the unit to "/v2/units/add" with null properties left out. The unit name appears only
    ''' in the log lines.
    ''' </summary>
    Public Function APIUnitAdd(ByVal UnitDataEx As clsUnitExtended) As Integer
        Try
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(UnitDataEx, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/units/add", AuthToken, "POST", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UnitName={0},ResultCode={1},ResultDesc={2}", UnitDataEx.UnitName, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UnitName={0},WebException={1}", UnitDataEx.UnitName, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UnitName={0},ex.Message={1}", UnitDataEx.UnitName, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' Fills in missing start and expiration dates with the same defaults used for cards, then
    ''' POSTs the rental to "/v2/units/rent/" plus the unit name. A caught exception returns -10002
    ''' here rather than -10000.
    ''' </summary>
    Public Function APIUnitRentByName(ByVal UnitName As String, ByVal UnitExt As clsRentUnitExtendedInfo) As Integer
        Try
            If UnitExt.StartDate Is Nothing Then
                UnitExt.StartDate = New Date(2019, 1, 1)
            End If
            If UnitExt.ExpirationDate Is Nothing Then
                UnitExt.ExpirationDate = New Date(2035, 12, 31)
            End If

            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(UnitExt, jset)
            Dim MyParams As List(Of String)

            ' UnitName is inserted into the path without escaping, so a name containing "/" or "?"
            ' changes the URL.
            MyParams = IssueRequest(APISiteURL & "/v2/units/rent/" & UnitName.ToString, AuthToken, "POST", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UnitID={0},ResultCode={1},ResultDesc={2}", UnitName, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UnitID={0},WebException={1}", UnitName, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UnitID={0},ex.Message={1}", UnitName, ex.Message))
            Return -10002
        End Try

    End Function

    ''' <summary>
    ''' POSTs without a body to "/v2/units/{UnitID}/suspended/{state}". Boolean.ToString gives
    ''' "True" or "False" with a capital first letter here, whereas APIUserUpdateSuspendStatus
    ''' lowercases the value.
    ''' </summary>
    Public Function APIUnitSuspendByID(ByVal UnitID As Integer, ByVal SuspendState As Boolean) As Integer
        Try
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/units/" & UnitID.ToString & "/suspended/" & SuspendState.ToString, AuthToken, "POST")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UnitID={0},ResultCode={1},ResultDesc={2}", UnitID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UnitID={0},WebException={1}", UnitID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UnitID={0},ex.Message={1}", UnitID, ex.Message))
            Return -10002
        End Try

    End Function

    ''' <summary>
    ''' PUTs without a body to "/v2/units/{UnitID}/tousers/{UserID}". A caught exception returns
    ''' -10002.
    ''' </summary>
    Public Function APIUnitAddSecondaryUserID(ByVal UnitID As Integer, ByVal UserID As Integer) As Integer
        Try
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/units/" & UnitID.ToString & "/tousers/" & UserID.ToString, AuthToken, "PUT")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UnitID={0},ResultCode={1},ResultDesc={2}", UnitID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UnitID={0},WebException={1}", UnitID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UnitID={0},ex.Message={1}", UnitID, ex.Message))
            Return -10002
        End Try

    End Function

    ''' <summary>
    ''' Uses the same path as APIUnitAddSecondaryUserID, but with DELETE, so the two calls differ
    ''' only in method.
    ''' </summary>
    Public Function APIUnitVacateSecondaryUserID(ByVal UnitID As Integer, ByVal UserID As Integer) As Integer
        Try
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/units/" & UnitID.ToString & "/tousers/" & UserID.ToString, AuthToken, "DELETE")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UnitID={0},ResultCode={1},ResultDesc={2}", UnitID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UnitID={0},WebException={1}", UnitID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UnitID={0},ex.Message={1}", UnitID, ex.Message))
            Return -10002
        End Try

    End Function

    ''' <summary>
    ''' Sends a DELETE to "/v2/units/{UnitID}/vacate/" with a trailing slash. A caught exception
    ''' returns -10002.
    ''' </summary>
    Public Function APIUnitVacateByID(ByVal UnitID As Integer) As Integer
        Try
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/units/" & UnitID.ToString & "/vacate/", AuthToken, "DELETE")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UnitID={0},ResultCode={1},ResultDesc={2}", UnitID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UnitID={0},WebException={1}", UnitID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UnitID={0},ex.Message={1}", UnitID, ex.Message))
            Return -10002
        End Try

    End Function

    ''' <summary>
    ''' Fills in missing start and expiration dates with the 2019 and 2035 defaults, then POSTs the
    ''' user to "/v2/users/add" with null properties left out.
    ''' </summary>
    Public Function APIUserAddExtended(ByVal UserDataEx As clsUserExtended) As Integer
        Try
            If UserDataEx.StartDate Is Nothing Then
                UserDataEx.StartDate = New Date(2019, 1, 1)
            End If
            If UserDataEx.ExpirationDate Is Nothing Then
                UserDataEx.ExpirationDate = New Date(2035, 12, 31)
            End If
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(UserDataEx, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/users/add", AuthToken, "POST", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserLastName={0},ResultCode={1},ResultDesc={2}", UserDataEx.LastName, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserLastName={0},WebException={1}", UserDataEx.LastName, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserLastName={0},ex.Message={1}", UserDataEx.LastName, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' Applies the same date defaults as APIUserAddExtended, then PUTs to "/v2/users/edit/" plus
    ''' UserID. A user whose dates are Nothing therefore gets the defaults written on every update.
    ''' </summary>
    Public Function APIUserUpdateExtended(ByVal UserID As Integer, ByVal UserDataEx As clsUserExtended) As Integer
        Try
            If UserDataEx.StartDate Is Nothing Then
                UserDataEx.StartDate = New Date(2019, 1, 1)
            End If
            If UserDataEx.ExpirationDate Is Nothing Then
                UserDataEx.ExpirationDate = New Date(2035, 12, 31)
            End If
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(UserDataEx, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/users/edit/" & UserID.ToString, AuthToken, "PUT", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", UserID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", UserID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", UserID, ex.Message))

        End Try
        Return -10000
    End Function

    ''' <summary>
    ''' PUTs to the same edit path as APIUserUpdateExtended but fills in no dates. With nulls left
    ''' out, only the properties set on UserData are sent.
    ''' </summary>
    Public Function APIUserUpdate(ByVal UserID As Integer, ByVal UserData As clsUser) As Integer
        Try
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(UserData, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/users/edit/" & UserID.ToString, AuthToken, "PUT", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", UserID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},APIResponse={1}", UserID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", UserID, ex.Message))

        End Try
        Return -10000

    End Function

    Public Function APIUserUpdateSuspendStatus(ByVal UserID As Integer, ByVal Suspended As Boolean) As Integer
        Try

            Dim MyParams As List(Of String)

            ' ToLower turns True into "true" and False into "false" in the path.
            MyParams = IssueRequest(APISiteURL & "/v2/users/" & UserID.ToString & "/suspended/" & Suspended.ToString.ToLower(), AuthToken, "POST")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", UserID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", UserID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", UserID, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' A negative UserID returns 0 without any request, the same value a server might return as its
    ''' result code. Zero and positive ids send a DELETE to "/v2/users/" plus the id.
    ''' </summary>
    Public Function APIUserRemove(ByVal UserID As Integer) As Integer
        Try
            If UserID < 0 Then
                Return 0
            End If
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/users/" & UserID.ToString, AuthToken, "DELETE")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", UserID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", UserID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", UserID, ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' POSTs one processing item to "/v2/sites/processData" with null properties left out. The log
    ''' carries no identifier of the item.
    ''' </summary>
    Public Function APIInsertProcessedData(ByVal PMSDataItem As clsAPIProcessData) As Integer
        Try
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(PMSDataItem, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/sites/processData", AuthToken, "POST", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("ResultCode={0},ResultDesc={1}", RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("WebException={0}", MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("ex.Message={0}", ex.Message))

        End Try
        Return -10000

    End Function


    ''' <summary>
    ''' POSTs a processing result to "/v2/sites/processResult" and maps the reply in the same way as
    ''' APIInsertProcessedData.
    ''' </summary>
    Public Function APIInsertProcessedDataResult(ByVal PMSDataResult As clsAPIProcessResultInfo) As Integer
        Try
            Dim jset As New Newtonsoft.Json.JsonSerializerSettings
            jset.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            Dim payload As String = JsonConvert.SerializeObject(PMSDataResult, jset)
            Dim MyParams As List(Of String)

            MyParams = IssueRequest(APISiteURL & "/v2/sites/processResult", AuthToken, "POST", payload.Length, payload)

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("ResultCode={0},ResultDesc={1}", RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("WebException={0}", MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("ex.Message={0}", ex.Message))

        End Try
        Return -10000

    End Function

    ''' <summary>
    ''' The path puts UserID before AccessLevelID
    ''' ("/v2/users/{UserID}/accesslevels/{AccessLevelID}"), while the parameters come in the
    ''' opposite order. Callers must pass the access level first.
    ''' </summary>
    Public Function APIAccessLevelRemoveUser(ByVal AccessLevelID As Integer, ByVal UserID As Integer) As Integer
        Try
            Dim MyParams As List(Of String)
            MyParams = IssueRequest(APISiteURL & "/v2/users/" & UserID.ToString & "/accesslevels/" & AccessLevelID.ToString, AuthToken, "DELETE")

            If MyParams(0) <> "" Then
                'Success! 
                Dim RequestResults = JsonConvert.DeserializeObject(Of clsActionElements)(MyParams(0))
                LogManager.LogDebug(String.Format("UserID={0},ResultCode={1},ResultDesc={2}", AccessLevelID, RequestResults.ResultCode, RequestResults.ResultDesc))
                Return RequestResults.ResultCode
            Else
                'Error! See Error Code for details.
                LogManager.LogError(String.Format("UserID={0},WebException={1}", AccessLevelID, MyParams(1)))
                If MyParams(1) = "400" Then
                    Return -400 ''General error (WebException 400)
                Else
                    Return -10001 ''Status code unknown
                End If
            End If
        Catch ex As Exception
            LogManager.LogError(String.Format("UserID={0},ex.Message={1}", AccessLevelID, ex.Message))

        End Try

        Return -10000

    End Function

    ''' <summary>
    ''' Uses the same paging rules as GetAllAccessLevels on "/v2/userstoaccesslevels/mod/0.0/",
    ''' clearing and then filling UserToAccessLevelList.
    ''' </summary>
    Public Function GetAllUserToAccessLevels(UserToAccessLevelList As List(Of clsUserToAccessLevelElements)) As String
        Dim StartID As Integer = 0
        Dim result As List(Of String)
        Dim ContinueLoop As Boolean = True
        'reset the list
        UserToAccessLevelList.Clear()

        Do While ContinueLoop
            Try
                'UserToAccessLevels
                result = IssueRequest(APISiteURL & "/v2/userstoaccesslevels/mod/0.0/" & StartID.ToString, AuthToken, "GET")
                If result(0) <> "" And result(0) <> "null" Then
                    Dim MyUserToAccessLevelElements = JsonConvert.DeserializeObject(Of List(Of clsUserToAccessLevelElements))(result(0))
                    Dim MyElement As clsUserToAccessLevelElements = MyUserToAccessLevelElements(0)
                    If MyElement.NextStartId <= StartID Then
                        ContinueLoop = False
                    End If
                    UserToAccessLevelList.AddRange(MyUserToAccessLevelElements)
                    StartID = MyElement.NextStartId
                    Dim iCount As Integer = MyUserToAccessLevelElements.Count Mod 100
                    If iCount > 0 Then
                        'less than 100 records returned
                        ContinueLoop = False
                    End If
                Else
                    ContinueLoop = False
                End If
            Catch ex As Exception
                LogManager.LogError("ex.Message=" & ex.Message)
                ContinueLoop = False
            End Try
        Loop
        LogManager.LogDebug(String.Format("{0} Records Retrieved", UserToAccessLevelList.Count))
        Return ""
    End Function

    ''' <summary>
    ''' Sends one request and returns a two-item list. Item 0 is the body text, or "" on any
    ''' WebException. Item 1 is the HTTP status number as text on a WebException, or "" otherwise. A
    ''' WebException with no response, such as a name lookup failure or a timeout, makes the status
    ''' read throw NullReferenceException. That exception is not caught here and reaches the caller,
    ''' as do failures while writing the body.
    ''' </summary>
    Private Function IssueRequest(ByVal MyURL As String, ByVal MyAuth As String, ByVal MyMethod As String, Optional ByVal CLength As Integer = 0, Optional ByVal PayloadStr As String = "") As List(Of String)
        Dim request As HttpWebRequest = WebRequest.Create(MyURL)
        request.Headers.Add("Authorization: Bearer " & MyAuth)
        request.UserAgent = "BridgeApp/1.38"
        ' Decompression is turned off, so no Accept-Encoding header is added and the body is read
        ' exactly as sent.
        request.AutomaticDecompression = DecompressionMethods.None
        request.Method = MyMethod

        If MyMethod = "POST" Or MyMethod = "PUT" Then
            ' This value is overwritten two lines below. Only the UTF-8 byte count is sent.
            request.ContentLength = CLength
            Dim BodyDataBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(PayloadStr)

            ' The byte count can exceed the character count: a payload "é" has Length 1 but sends
            ' ContentLength 2.
            request.ContentLength = BodyDataBytes.Count

            ' Only a positive CLength writes the body and sets the JSON content type. A POST or
            ' PUT without a body goes out with ContentLength 0 and no request stream.
            If CLength > 0 Then
                request.ContentType = "application/json"
                ' A StreamWriter built on a stream writes UTF-8 without a byte order mark, so the
                ' bytes written match the ContentLength computed above.
                Dim streamWriter As New System.IO.StreamWriter(request.GetRequestStream())
                streamWriter.Write(PayloadStr)
                streamWriter.Close()
            End If
        End If
        If MyMethod = "DELETE" Then
            ' DELETE requests always declare an empty JSON body and ask intermediaries not to
            ' serve a cached reply.
            request.ContentType = "application/json"
            request.ContentLength = 0
            request.Headers.Set("Pragma", "no-cache")
        End If
        Dim HTTPResults As String
        HTTPResults = ""

        Dim Err_Number As String
        Err_Number = ""
        Try
            ' Using disposes the response and its stream even if reading throws. A read failure
            ' that is not a WebException propagates to the caller.
            Using response As HttpWebResponse = request.GetResponse
                Using dataStream As IO.Stream = response.GetResponseStream
                    Dim reader As New IO.StreamReader(dataStream)
                    HTTPResults = reader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
            ' The response's status is turned into its number and then stored as text. So a 400
            ' reply gives "400", which the callers compare against. The error response is closed.
            Using ex.Response
                Err_Number = CType(CType(ex.Response, HttpWebResponse).StatusCode, Integer)
            End Using
            Return New List(Of String) From {HTTPResults, Err_Number}
        End Try
        ' On success the status slot stays "", so callers detect success from a non-empty body
        ' alone.
        Return New List(Of String) From {HTTPResults, Err_Number}

    End Function


End Class
