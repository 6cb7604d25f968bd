''' <summary>
''' Jobs 1 and 2: call a web API, and tell the caller what went wrong.
''' </summary>
Public Class cWebApiTests
    ''' <summary>
    ''' Maps the method name to the matching cWebRequest call. POST, PUT and PATCH send the same
    ''' JSON body with a non-ASCII character in it, and DELETE and GET send an empty body. Any name
    ''' not matched in the Select falls through to GET. Every call asks for application/json as the
    ''' Accept value.
    ''' </summary>
    Private Shared Function Send(szMethod As String, szUrl As String, objRequest As cWebRequest, objHeaders As cWebRequest.cHeaderInfo) As cWebRequest.cWebRequestResult
        ' The content type sent with the body, which the theory below expects the server to
        ' receive unchanged as Content-Type.
        Const szJson As String = "application/json; charset=utf-8"
        Select Case szMethod
            Case "POST" : Return objRequest.DoPostRequest(szUrl, objHeaders, "{""name"":""café""}", szJson, "application/json")
            Case "PUT" : Return objRequest.DoPUTRequest(szUrl, objHeaders, "{""name"":""café""}", szJson, "application/json")
            Case "PATCH" : Return objRequest.DoPATCHRequest(szUrl, objHeaders, "{""name"":""café""}", szJson, "application/json")
            Case "DELETE" : Return objRequest.DoDELETERequest(szUrl, objHeaders, String.Empty, "application/json")
        End Select
        Return objRequest.DoGETRequest(szUrl, objHeaders, String.Empty, "application/json")
    End Function

    <Theory>
    <InlineData("GET")>
    <InlineData("POST")>
    <InlineData("PUT")>
    <InlineData("PATCH")>
    <InlineData("DELETE")>
    Public Sub SendsEachMethodAndReadsTheReply(szMethod As String)
        ' The server answers every method with 200 and a JSON body holding a euro sign, so the
        ' reply text is checked for each verb.
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 200, "application/json; charset=utf-8", "{""price"":""€5""}"))
            ' These three settings come back as the single X-Pos-Details header "AB:Till:3",
            ' joined in the order company, location, terminal.
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0") With {.CompanyCode = "AB", .Location = "Till", .Terminal = 3}
            Dim objHeaders As New cWebRequest.cHeaderInfo
            objHeaders.AddHeader("X-Api-Key", "k1")

            ' The query string is part of the URL, and the server is expected to see the path with
            ' "?id=7" still on it.
            Dim objRet = Send(szMethod, objServer.m_szUrl & "api/items?id=7", objRequest, objHeaders)

            Assert.Equal(szMethod, objServer.m_szMethod)
            Assert.Equal("/api/items?id=7", objServer.m_szPath)
            Assert.Equal("application/json", objServer.m_objHeaders("Accept"))
            Assert.Equal("k1", objServer.m_objHeaders("X-Api-Key"))
            Assert.Equal("AB:Till:3", objServer.m_objHeaders("X-Pos-Details"))
            ' Only the three body-carrying verbs are checked for the sent body and its
            ' Content-Type.
            If szMethod = "POST" OrElse szMethod = "PUT" OrElse szMethod = "PATCH" Then
                Assert.Equal("{""name"":""café""}", objServer.m_szBody)
                Assert.Equal("application/json; charset=utf-8", objServer.m_objHeaders("Content-Type"))
            End If

            ' The result echoes the method, the full URL and the Accept value it used, alongside
            ' the status and reply text.
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eNoError, objRet.m_eErrorCode)
            Assert.Equal(HttpStatusCode.OK, objRet.m_iStatusCode)
            Assert.Equal("{""price"":""€5""}", objRet.m_szData)
            Assert.Equal(szMethod, objRet.m_szMethodUsed)
            Assert.Equal(objServer.m_szUrl & "api/items?id=7", objRet.m_szURLUsed)
            Assert.Equal("application/json", objRet.m_szAccecptUsed)
        End Using
    End Sub

    <Fact>
    Public Sub DefaultUserAgentAndPosDetailsLeaveOutEmptyParts()
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 200, "text/plain", "ok"))
            ' With no properties set, the User-Agent is built from the version argument as
            ' "PosLink 2.5", and no X-Pos-Details header is sent at all.
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "2.5")
            objRequest.DoGETRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty)
            Assert.Equal("PosLink 2.5", objServer.m_objHeaders("User-Agent"))
            Assert.Null(objServer.m_objHeaders("X-Pos-Details"))

            ' Location stays empty here, so the expected header is "AB:3" rather than "AB::3".
            ' Empty parts are dropped, not left as blank fields.
            objRequest.CompanyCode = "AB"
            objRequest.Terminal = 3
            objRequest.UserAgent = "Till/7"
            objRequest.DoGETRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty)
            Assert.Equal("Till/7", objServer.m_objHeaders("User-Agent"))
            Assert.Equal("AB:3", objServer.m_objHeaders("X-Pos-Details"))
        End Using
    End Sub

    <Theory>
    <InlineData("text/plain; charset=utf-8", "£5 é")>
    <InlineData("text/plain", "??5 ??")>
    Public Sub DecodesUtf8OnlyWhenTheCharsetSaysSo(szContentType As String, szExpected As String)
        ' The same reply text is sent with and without a UTF-8 charset. Without it, the expected
        ' text has two question marks for each of £ and é.
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 200, szContentType, "£5 é"))
            Dim objRet = New cWebRequest(cTestServer.NewFolder, "1.0").DoGETRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty)
            Assert.Equal(szExpected, objRet.m_szData)
        End Using
    End Sub

    <Fact>
    Public Sub FailedStatusGivesErrorWithTheBody()
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 500, "text/plain; charset=utf-8", "Stock service down"))
            ' A 500 reply counts as an error. The reply body lands in m_szError, and m_szData is
            ' left as an empty string.
            Dim objRet = New cWebRequest(cTestServer.NewFolder, "1.0").DoPostRequest(objServer.m_szUrl, Nothing, "x", "text/plain", String.Empty)
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objRet.m_eErrorCode)
            Assert.Equal(HttpStatusCode.InternalServerError, objRet.m_iStatusCode)
            Assert.Equal("Stock service down", objRet.m_szError)
            Assert.Equal("", objRet.m_szData)
        End Using
    End Sub

    <Fact>
    Public Sub RedirectIsAnErrorWhenDisabled()
        Using objServer As New cTestServer(Sub(c)
                                               c.Response.RedirectLocation = "/moved"
                                               cTestServer.Reply(c, 302, "text/plain", "moved")
                                           End Sub)
            ' With DisableRedirect set, the 302 comes back as an error carrying
            ' HttpStatusCode.Found. The server's request count of 1 shows that /moved was never
            ' fetched.
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0") With {.DisableRedirect = True}
            Dim objRet = objRequest.DoGETRequest(objServer.m_szUrl & "old", Nothing, String.Empty, String.Empty)
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objRet.m_eErrorCode)
            Assert.Equal(HttpStatusCode.Found, objRet.m_iStatusCode)
            Assert.Equal(1, objServer.m_iRequests)
        End Using
    End Sub

    <Fact>
    Public Sub SlowReplyAndNoServerGiveErrors()
        Using objServer As New cTestServer(Sub(c)
                                               Threading.Thread.Sleep(4000)
                                               cTestServer.Reply(c, 200, "text/plain", "late")
                                           End Sub)
            ' The server waits 4 seconds before replying, and both timeouts are 1 second. The call
            ' must fail and return within 3 seconds, so the timeout must cut the wait short.
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0") With {.MinTimeout = 1, .TimeOutSeconds = 1}
            Dim dtStart As DateTime = DateTime.Now
            Dim objRet = objRequest.DoGETRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty)
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objRet.m_eErrorCode)
            Assert.True((DateTime.Now - dtStart).TotalSeconds < 3)
        End Using

        ' Uses a port from cTestServer.FreePort, on which this test starts no server. The call
        ' must end in eError with some text in m_szError.
        Dim objNone = New cWebRequest(cTestServer.NewFolder, "1.0").DoGETRequest("http://127.0.0.1:" & cTestServer.FreePort & "/", Nothing, String.Empty, String.Empty)
        Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objNone.m_eErrorCode)
        Assert.NotEqual("", objNone.m_szError)
    End Sub

    <Fact>
    Public Sub UnsupportedMediaTypeSetsItsFlagAndSuccessSetsNone()
        ' The server returns 415 only when the request's content type is text/csv and 200
        ' otherwise, so one request object can meet both cases.
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, If(c.Request.ContentType = "text/csv", 415, 200), "text/plain", ""))
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")
            Dim objRet = objRequest.DoPostRequest(objServer.m_szUrl, Nothing, "a,b", "text/csv", String.Empty)
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objRet.m_eErrorCode)
            Assert.True(objRet.m_bUnsupportedContentType)

            objRet = objRequest.DoPostRequest(objServer.m_szUrl, Nothing, "{}", "application/json", String.Empty)
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eNoError, objRet.m_eErrorCode)
            ' The five flags are Booleans, so Or acts as a logical or here, and the assert fails
            ' if any one of them is set.
            Assert.False(objRet.m_bUnsupportedContentType Or objRet.m_bConnectError Or objRet.m_bTimeOut Or objRet.TLSorSSLError Or objRet.m_bServerBreakConnection)
        End Using
    End Sub

    <Fact>
    Public Sub HttpsCertsTurnOnTls12AndAcceptTheCertificate()
        ' ServicePointManager settings are shared by the whole process, so the old protocol is
        ' saved here and restored in Finally, and the callback is cleared there as well.
        Dim eBefore = ServicePointManager.SecurityProtocol
        Try
            ' The protocol starts as Tls11 alone, so the assert after HandleTLS shows that Tls12
            ' is added while Tls11 is kept.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
            cHttpsCerts.HandleTLS()
            Assert.Equal(SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12, ServicePointManager.SecurityProtocol)

            cHttpsCerts.HandleCert()
            ' The callback installed by HandleCert is expected to return True even when given a
            ' name-mismatch policy error.
            Assert.True(ServicePointManager.ServerCertificateValidationCallback(Nothing, Nothing, Nothing, Security.SslPolicyErrors.RemoteCertificateNameMismatch))
        Finally
            ServicePointManager.SecurityProtocol = eBefore
            ServicePointManager.ServerCertificateValidationCallback = Nothing
        End Try
    End Sub
End Class
