' Stand-in for Google's servers, not Google's code: an HTTP proxy on 127.0.0.1 that takes CONNECT for
' www.googleapis.com (Calendar v3) and oauth2.googleapis.com (sign-in) and answers them itself over TLS,
' with a certificate it makes and writes out as PEM. Calendars, their events and the tokens it issued are
' kept in a JSON state file, read before and written after each request, so a run can be seeded and read.
'   GoogleStandIn serve <port> <state.json> <cert.pem>
'   GoogleStandIn signin <state.json> <token-store folder>   (what the consent screen would have done)
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Web

Public Module StandIn

    Public Function Main(args As String()) As Integer

        If (args.Length = 4 AndAlso args(0) = "serve") Then
            Dim oServer As New StandInServer(CInt(args(1)), args(2), args(3))
            Console.WriteLine("Listening on 127.0.0.1:{0}, certificate in {1}", oServer.Port, args(3))
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        ElseIf (args.Length = 3 AndAlso args(0) = "signin") Then
            StandInServer.SignIn(args(1), args(2))
            Return 0
        End If

        Console.WriteLine("usage: GoogleStandIn serve <port> <state.json> <cert.pem> | signin <state.json> <token-store folder>")
        Return 1

    End Function

End Module

Public Class StandInServer

    Private Const kCalendarHost As String = "www.googleapis.com"
    Private Const kOAuthHost As String = "oauth2.googleapis.com"
    Private Const kTokenFile As String = "Google.Apis.Auth.OAuth2.Responses.TokenResponse-user"
    Private Const kPageSize As Integer = 250      ' Events a page of the events list holds, as Google's default

    Private Structure Reply
        Public iStatus As Integer
        Public strContentType As String
        Public strBody As String
    End Structure

    Private ReadOnly m_strStatePath As String
    Private ReadOnly m_Certificate As X509Certificate2
    Private ReadOnly m_Listener As TcpListener
    Private Shared ReadOnly m_Lock As New Object

    Public Sub New(iPort As Integer, strStatePath As String, strPemPath As String)

        m_strStatePath = strStatePath
        m_Certificate = MakeCertificate(strPemPath)
        m_Listener = New TcpListener(Net.IPAddress.Loopback, iPort)
        m_Listener.Start()
        AcceptLoop()

    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    ' Issues a fresh token pair and writes it into the token store folder, as the consent screen would have
    Public Shared Sub SignIn(strStatePath As String, strFolder As String)

        Dim oToken As JsonObject
        SyncLock m_Lock
            Dim oState As JsonObject = LoadState(strStatePath)
            oToken = NewToken(oState, NewSecret("1//"))
            SaveState(strStatePath, oState)
        End SyncLock

        oToken("token_type") = "Bearer"
        oToken("expires_in") = 3599
        oToken("scope") = "https://www.googleapis.com/auth/calendar"
        oToken("Issued") = DateTime.Now
        oToken("IssuedUtc") = DateTime.UtcNow
        oToken.Remove("revoked")
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, kTokenFile), oToken.ToJsonString())

    End Sub

    Private Shared Function MakeCertificate(strPemPath As String) As X509Certificate2

        Using rsa As RSA = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=Google stand-in", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim san As New SubjectAlternativeNameBuilder()
            san.AddDnsName(kCalendarHost)
            san.AddDnsName(kOAuthHost)
            request.CertificateExtensions.Add(san.Build())
            request.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
            Using cert As X509Certificate2 = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1))
                File.WriteAllText(strPemPath, cert.ExportCertificatePem())
                Return X509CertificateLoader.LoadPkcs12(cert.Export(X509ContentType.Pkcs12), Nothing)
            End Using
        End Using

    End Function

    Private Async Sub AcceptLoop()
        While True
            Dim client As TcpClient = Await m_Listener.AcceptTcpClientAsync()
            Dim tHandle = Task.Run(Sub() HandleClient(client))
        End While
    End Sub

    Private Sub HandleClient(client As TcpClient)

        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim astrConnect As String() = ReadHead(stream)(0).Split(" "c)
                Dim strHost As String = astrConnect(1).Split(":"c)(0)

                If (astrConnect(0) <> "CONNECT" OrElse (strHost <> kCalendarHost AndAlso strHost <> kOAuthHost)) Then
                    WriteText(stream, "HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    Return
                End If

                WriteText(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using ssl As New SslStream(stream)
                    ssl.AuthenticateAsServer(m_Certificate, False, SslProtocols.Tls12 Or SslProtocols.Tls13, False)
                    ServeRequests(ssl, strHost)
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection ended: {0}", ex.Message)
        End Try

    End Sub

    ' Answers the HTTP/1.1 requests that come through the tunnel, until the client closes it
    Private Sub ServeRequests(ssl As Stream, strHost As String)

        Dim listHead As List(Of String) = ReadHead(ssl)

        While (listHead IsNot Nothing)

            Dim astrRequest As String() = listHead(0).Split(" "c)
            Dim dictHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each strLine As String In listHead.Skip(1)
                Dim iColon As Integer = strLine.IndexOf(":"c)
                dictHeaders(strLine.Substring(0, iColon).Trim()) = strLine.Substring(iColon + 1).Trim()
            Next

            If (dictHeaders.ContainsKey("Expect")) Then
                WriteText(ssl, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End If

            Dim abBody(If(dictHeaders.ContainsKey("Content-Length"), CInt(dictHeaders("Content-Length")), 0) - 1) As Byte
            ssl.ReadExactly(abBody)

            Dim sReply As Reply
            SyncLock m_Lock
                Dim oState As JsonObject = LoadState(m_strStatePath)
                If (strHost = kOAuthHost) Then
                    sReply = OAuthCall(oState, astrRequest(1), Encoding.UTF8.GetString(abBody))
                Else
                    sReply = CalendarCall(oState, astrRequest(0), astrRequest(1), dictHeaders, Encoding.UTF8.GetString(abBody))
                End If
                If (astrRequest(0) <> "GET" OrElse strHost = kOAuthHost) Then SaveState(m_strStatePath, oState)
            End SyncLock

            Console.WriteLine("{0} https://{1}{2} -> {3}", astrRequest(0), strHost, astrRequest(1), sReply.iStatus)
            Dim abReply As Byte() = Encoding.UTF8.GetBytes(sReply.strBody)
            WriteText(ssl, String.Format("HTTP/1.1 {0} {1}{2}Content-Type: {3}{2}Content-Length: {4}{2}{2}",
                                         sReply.iStatus, ReasonPhrase(sReply.iStatus), vbCrLf, sReply.strContentType, abReply.Length))
            ssl.Write(abReply)
            ssl.Flush()

            listHead = ReadHead(ssl)
        End While

    End Sub

    ' The request or status line and the header lines, up to the empty line; Nothing at the end of the stream
    Private Shared Function ReadHead(stream As Stream) As List(Of String)

        Dim listLines As New List(Of String)
        Dim sbLine As New StringBuilder()

        Do
            Dim iByte As Integer = stream.ReadByte()
            If (iByte < 0) Then Return Nothing
            If (iByte = 10) Then
                If (sbLine.Length = 0) Then Return listLines
                listLines.Add(sbLine.ToString())
                sbLine.Clear()
            ElseIf (iByte <> 13) Then
                sbLine.Append(ChrW(iByte))
            End If
        Loop

    End Function

    Private Shared Sub WriteText(stream As Stream, strText As String)
        stream.Write(Encoding.ASCII.GetBytes(strText))
        stream.Flush()
    End Sub

    Private Shared Function ReasonPhrase(iStatus As Integer) As String
        Select Case iStatus
            Case 200 : Return "OK"
            Case 204 : Return "No Content"
            Case 400 : Return "Bad Request"
            Case 401 : Return "Unauthorized"
            Case Else : Return "Not Found"
        End Select
    End Function

    Private Shared Function JsonReply(iStatus As Integer, oBody As JsonNode) As Reply
        Return New Reply With {.iStatus = iStatus, .strContentType = "application/json; charset=UTF-8", .strBody = oBody.ToJsonString()}
    End Function

    Private Shared Function ErrorReply(iStatus As Integer, strMessage As String) As Reply
        Return JsonReply(iStatus, New JsonObject From {{"error", New JsonObject From {{"code", iStatus}, {"message", strMessage}}}})
    End Function

    ' The token endpoint's refresh_token grant, and the revoke endpoint
    Private Shared Function OAuthCall(oState As JsonObject, strTarget As String, strBody As String) As Reply

        Dim oForm = HttpUtility.ParseQueryString(strBody)
        Dim oQuery = HttpUtility.ParseQueryString(New Uri("https://" & kOAuthHost & strTarget).Query)
        Dim listTokens As List(Of JsonNode) = oState("tokens").AsArray().ToList()

        If (strTarget.StartsWith("/token")) Then
            ' Only grant_type and refresh_token are checked; client_id and client_secret in the
            ' form are ignored, whereas Google's token endpoint requires and checks them.
            Dim oToken As JsonNode = listTokens.FirstOrDefault(Function(t) CStr(t("refresh_token")) = oForm("refresh_token") AndAlso Not CBool(t("revoked")))
            If (oForm("grant_type") <> "refresh_token" OrElse oToken Is Nothing) Then
                Return JsonReply(400, New JsonObject From {{"error", "invalid_grant"}, {"error_description", "Token has been expired or revoked."}})
            End If
            Dim oNew As JsonObject = NewToken(oState, CStr(oToken("refresh_token")))
            Return JsonReply(200, New JsonObject From {{"access_token", CStr(oNew("access_token"))}, {"expires_in", 3599},
                                                       {"scope", "https://www.googleapis.com/auth/calendar"}, {"token_type", "Bearer"}})
        End If

        If (strTarget.StartsWith("/revoke")) Then
            Dim strToken As String = If(oQuery("token"), oForm("token"))
            Dim oToken As JsonNode = listTokens.FirstOrDefault(Function(t) CStr(t("access_token")) = strToken OrElse CStr(t("refresh_token")) = strToken)
            If (oToken Is Nothing) Then
                Return JsonReply(400, New JsonObject From {{"error", "invalid_token"}})
            End If
            ' Revoking either token of a grant revokes the whole grant
            For Each oGrant As JsonNode In listTokens.Where(Function(t) CStr(t("refresh_token")) = CStr(oToken("refresh_token")))
                oGrant("revoked") = True
            Next
            Return JsonReply(200, New JsonObject())
        End If

        Return ErrorReply(404, "Not Found")

    End Function

    ' A Calendar v3 call, or a batch of them
    Private Shared Function CalendarCall(oState As JsonObject, strMethod As String, strTarget As String,
                                         dictHeaders As Dictionary(Of String, String), strBody As String) As Reply

        Dim strAuth As String = ""
        dictHeaders.TryGetValue("Authorization", strAuth)
        ' An access token passes for as long as its grant is not revoked, whatever expires_in
        ' said; Google's access tokens stop working after about an hour.
        If (Not oState("tokens").AsArray().Any(Function(t) "Bearer " & CStr(t("access_token")) = strAuth AndAlso Not CBool(t("revoked")))) Then
            Return ErrorReply(401, "Request had invalid authentication credentials.")
        End If

        If (strMethod = "POST" AndAlso strTarget = "/batch/calendar/v3") Then
            Return BatchCall(oState, dictHeaders("Content-Type"), strBody)
        End If

        Return EventsCall(oState, strMethod, New Uri("https://" & kCalendarHost & strTarget), strBody)

    End Function

    ' The multipart/mixed batch: each part an HTTP request, answered in a part of the reply in the same order
    Private Shared Function BatchCall(oState As JsonObject, strContentType As String, strBody As String) As Reply

        Dim strBoundary As String = strContentType.Substring(strContentType.IndexOf("boundary=") + 9).Trim(""""c)
        Dim strReplyBoundary As String = "batch_" & Guid.NewGuid().ToString("N")
        Dim sbReply As New StringBuilder()
        Dim iPart As Integer = 0

        For Each strPart As String In strBody.Replace(vbCrLf, vbLf).Split("--" & strBoundary).Skip(1)
            If (strPart.StartsWith("--")) Then Exit For

            ' Part headers, then the request line, its headers and its body
            Dim astrSections As String() = strPart.Trim(vbLf(0)).Split(vbLf & vbLf, 3)
            Dim astrRequest As String() = astrSections(1).Split(vbLf(0))(0).Split(" "c)
            Dim sReply As Reply = EventsCall(oState, astrRequest(0), New Uri(astrRequest(1)), If(astrSections.Length > 2, astrSections(2), ""))

            iPart += 1
            ' Parts are numbered response-1, response-2 and so on in request order, rather than
            ' echoing each request part's own Content-ID as Google does.
            sbReply.Append("--" & strReplyBoundary & vbCrLf & "Content-Type: application/http" & vbCrLf & "Content-ID: response-" & iPart & vbCrLf & vbCrLf)
            sbReply.Append("HTTP/1.1 " & sReply.iStatus & " " & ReasonPhrase(sReply.iStatus) & vbCrLf)
            sbReply.Append("Content-Type: " & sReply.strContentType & vbCrLf & vbCrLf & sReply.strBody & vbCrLf)
        Next

        sbReply.Append("--" & strReplyBoundary & "--" & vbCrLf)
        Return New Reply With {.iStatus = 200, .strContentType = "multipart/mixed; boundary=" & strReplyBoundary, .strBody = sbReply.ToString()}

    End Function

    Private Shared Function EventsCall(oState As JsonObject, strMethod As String, uri As Uri, strBody As String) As Reply

        Dim astrPath As String() = uri.AbsolutePath.Split("/"c).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
        Dim oQuery = HttpUtility.ParseQueryString(uri.Query)
        Dim oCalendars As JsonArray = oState("calendars").AsArray()

        ' /calendar/v3/users/me/calendarList
        If (strMethod = "GET" AndAlso uri.AbsolutePath = "/calendar/v3/users/me/calendarList") Then
            Dim oItems As New JsonArray()
            For Each oEntry As JsonNode In oCalendars
                oItems.Add(New JsonObject From {{"kind", "calendar#calendarListEntry"}, {"id", CStr(oEntry("id"))},
                                                {"summary", CStr(oEntry("summary"))}, {"accessRole", CStr(oEntry("accessRole"))}})
            Next
            Return JsonReply(200, New JsonObject From {{"kind", "calendar#calendarList"}, {"items", oItems}})
        End If

        ' /calendar/v3/calendars/{calendarId}/events[/{eventId}]
        If (astrPath.Length < 6 OrElse astrPath(3) <> "calendars" OrElse astrPath(5) <> "events") Then
            Return ErrorReply(404, "Not Found")
        End If
        Dim oCalendar As JsonNode = oCalendars.FirstOrDefault(Function(c) CStr(c("id")) = astrPath(4))
        If (oCalendar Is Nothing) Then
            Return ErrorReply(404, "Not Found")
        End If
        ' The calendar's accessRole is not checked, so inserts and deletes succeed even on a
        ' calendar listed as reader, where Google answers 403.
        Dim oEvents As JsonArray = oCalendar("events").AsArray()

        If (astrPath.Length = 7 AndAlso strMethod = "DELETE") Then
            Dim oEvent As JsonNode = oEvents.FirstOrDefault(Function(e) CStr(e("id")) = astrPath(6))
            If (oEvent Is Nothing) Then
                Return ErrorReply(404, "Not Found")
            End If
            ' The event is removed outright; Google keeps a deleted event with status cancelled
            ' and answers a second delete of it with 410 Gone rather than 404.
            oEvents.Remove(oEvent)
            Return New Reply With {.iStatus = 204, .strContentType = "application/json; charset=UTF-8", .strBody = ""}
        End If

        If (astrPath.Length = 6 AndAlso strMethod = "POST") Then
            ' The event is stored as sent, with only kind, id and status added; Google also fills
            ' in fields such as created, updated, etag, creator, organizer and htmlLink.
            Dim oEvent As JsonObject = JsonNode.Parse(strBody).AsObject()
            If (EventEnd(oEvent) <= EventStart(oEvent)) Then
                Return ErrorReply(400, "The specified time range is empty.")
            End If
            oEvent("kind") = "calendar#event"
            oEvent("id") = Guid.NewGuid().ToString("N")
            oEvent("status") = "confirmed"
            oEvents.Add(oEvent)
            Return JsonReply(200, oEvent)
        End If

        If (astrPath.Length = 6 AndAlso strMethod = "GET") Then
            ' An event is listed when it ends after timeMin, starts before timeMax and has every shared property asked for
            Dim dtMin As DateTimeOffset = If(oQuery("timeMin") Is Nothing, DateTimeOffset.MinValue, DateTimeOffset.Parse(oQuery("timeMin")))
            Dim dtMax As DateTimeOffset = If(oQuery("timeMax") Is Nothing, DateTimeOffset.MaxValue, DateTimeOffset.Parse(oQuery("timeMax")))
            Dim astrProperties As String() = If(oQuery.GetValues("sharedExtendedProperty"), New String() {})

            Dim listFound = oEvents.Where(
                Function(e) EventStart(e) < dtMax AndAlso EventEnd(e) > dtMin AndAlso
                    astrProperties.All(Function(p) CStr(e("extendedProperties")?("shared")?(p.Split("="c, 2)(0))) = p.Split("="c, 2)(1)))
            ' orderBy=startTime is accepted without singleEvents=true, which Google rejects with
            ' 400; singleEvents is never read, so recurring events are not expanded into
            ' instances.
            If (oQuery("orderBy") = "startTime") Then
                listFound = listFound.OrderBy(Function(e) EventStart(e))
            End If

            ' One page of them; the page token is the number of events on the pages before
            Dim listAll As List(Of JsonNode) = listFound.ToList()
            Dim iFirst As Integer = If(oQuery("pageToken") Is Nothing, 0, CInt(oQuery("pageToken")))
            Dim oReply As New JsonObject From {{"kind", "calendar#events"}, {"items", New JsonArray(listAll.Skip(iFirst).Take(kPageSize).Select(Function(e) e.DeepClone()).ToArray())}}
            ' The page token is a plain offset into the matching events, such as "250" for the
            ' second page and "500" for the third, whereas Google's page tokens are opaque
            ' strings.
            If (listAll.Count > iFirst + kPageSize) Then
                oReply("nextPageToken") = CStr(iFirst + kPageSize)
            End If
            Return JsonReply(200, oReply)
        End If

        Return ErrorReply(404, "Not Found")

    End Function

    ' A date-time, or the start of the day of an all-day date (in UTC)
    Private Shared Function EventTime(oTime As JsonNode) As DateTimeOffset
        If (oTime("dateTime") IsNot Nothing) Then
            Return DateTimeOffset.Parse(CStr(oTime("dateTime")))
        End If
        Return DateTimeOffset.Parse(CStr(oTime("date")) & "T00:00:00Z")
    End Function

    Private Shared Function EventStart(oEvent As JsonNode) As DateTimeOffset
        Return EventTime(oEvent("start"))
    End Function

    ' The end is exclusive: an all-day event ends at the start of the day after its last
    Private Shared Function EventEnd(oEvent As JsonNode) As DateTimeOffset
        Return EventTime(oEvent("end"))
    End Function

    Private Shared Function NewSecret(strPrefix As String) As String
        Return strPrefix & Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLowerInvariant()
    End Function

    ' Adds a new access token for the refresh token to the state
    Private Shared Function NewToken(oState As JsonObject, strRefreshToken As String) As JsonObject
        Dim oToken As New JsonObject From {{"access_token", NewSecret("ya29.")}, {"refresh_token", strRefreshToken}, {"revoked", False}}
        oState("tokens").AsArray().Add(oToken)
        Return oToken.DeepClone().AsObject()
    End Function

    Private Shared Function LoadState(strPath As String) As JsonObject
        Dim oState As JsonObject = If(File.Exists(strPath), JsonNode.Parse(File.ReadAllText(strPath)).AsObject(), New JsonObject())
        If (oState("calendars") Is Nothing) Then oState("calendars") = New JsonArray()
        If (oState("tokens") Is Nothing) Then oState("tokens") = New JsonArray()
        Return oState
    End Function

    Private Shared Sub SaveState(strPath As String, oState As JsonObject)
        File.WriteAllText(strPath, oState.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

End Class
