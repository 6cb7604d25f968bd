''' <summary>
''' Job 3: run several calls at once.
''' </summary>
Public Class cThreadTests
    <Fact>
    Public Sub RunsGetAndPostKeysTogether()
        Dim objStub As New StubServer.cStubServer(0, cTestServer.NewFolder)
        objStub.Start()
        Try
            Dim szUrl As String = "http://127.0.0.1:" & objStub.Port & "/"
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")
            ' Each request is stored under a key, and g1, g2 and p1 are used later to look up the
            ' results.
            objRequest.AddThreadRequest(szUrl & "stock", Nothing, String.Empty, String.Empty, "g1")
            objRequest.AddThreadRequest(szUrl & "prices", Nothing, String.Empty, String.Empty, "g2")
            ' With False the post waits for DoThreadWork. The p2 request further down passes True
            ' and completes without DoThreadWork being called.
            objRequest.AddThreadRequest(szUrl & "sale", Nothing, "application/json", String.Empty, "p1", "{""total"":5}", False)

            Dim objTable As Hashtable = objRequest.DoThreadWork(20, 10, cTestServer.NewFolder, "1.0")

            Assert.Equal(3, objTable.Count)
            Assert.True(objRequest.GetThreadResult("g1").m_bComplete And objRequest.GetThreadResult("g2").m_bComplete And objRequest.GetThreadResult("p1").m_bComplete)
            ' The echo XML is not indented, so the method and path elements sit next to each
            ' other, which lets one substring match both.
            Assert.Contains("<method>GET</method><path>/stock</path>", objRequest.GetWebRequestThreadResult("g1").m_szData)
            Assert.Contains("<method>GET</method><path>/prices</path>", objRequest.GetWebRequestThreadResult("g2").m_szData)
            Assert.Contains("<method>POST</method><path>/sale</path><ContentType>application/json</ContentType>", objRequest.GetWebRequestThreadResult("p1").m_szData)
            Assert.Contains("<body>{""total"":5}</body>", objRequest.GetWebRequestThreadResult("p1").m_szData)
            ' An unknown key gives Nothing from both lookups rather than an exception.
            Assert.Null(objRequest.GetThreadResult("unknown"))
            Assert.Null(objRequest.GetWebRequestThreadResult("unknown"))

            objRequest.AddThreadRequest(szUrl & "refund", Nothing, "text/plain", String.Empty, "p2", "r1", True)
            Dim objInstant As cWebRequest.cMultiWebRequest = objRequest.GetThreadResult("p2")
            ' SpinUntil polls for up to 10000 ms and returns False on timeout, which fails the
            ' assert.
            Assert.True(Threading.SpinWait.SpinUntil(Function() objInstant.m_bComplete, 10000))
            Assert.Contains("<body>r1</body>", objInstant.m_objResult.m_szData)
        Finally
            objStub.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ClearAbortsACallInFlightAndEmptiesTheTable()
        Using objServer As New cTestServer(Sub(c)
                                               ' The server holds its reply for 6 seconds, longer
                                               ' than either wait below, so the call is still in
                                               ' flight when the requests are cleared.
                                               Threading.Thread.Sleep(6000)
                                               cTestServer.Reply(c, 200, "text/plain", "late")
                                           End Sub)
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")
            objRequest.AddThreadRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty, "slow")
            Dim objSlow As cWebRequest.cMultiWebRequest = objRequest.GetThreadResult("slow")
            objRequest.DoThreadWork(0, 30, cTestServer.NewFolder, "1.0")
            ' m_objReceived is set as soon as the request arrives, before the 6 second sleep, so
            ' WaitOne(5000) proves the request has been sent.
            Assert.True(objServer.m_objReceived.WaitOne(5000))

            ' Clearing removes the key and aborts the call. objSlow was taken earlier, so the test
            ' can still see it complete with an error within 3 seconds, well before the 6 second
            ' reply.
            objRequest.ClearThradRequests()

            Assert.Null(objRequest.GetThreadResult("slow"))
            Assert.True(Threading.SpinWait.SpinUntil(Function() objSlow.m_bComplete, 3000))
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objSlow.m_objResult.m_eErrorCode)
        End Using
    End Sub
End Class
