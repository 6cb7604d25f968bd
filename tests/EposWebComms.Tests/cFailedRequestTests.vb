''' <summary>
''' Job 4: keep failed posts and send them again.
''' </summary>
Public Class cFailedRequestTests
    ''' <summary>
    ''' Posts to a port where nothing listens, so the call must fail. The assert makes sure each
    ''' caller gets a real failed result to save.
    ''' </summary>
    Private Shared Function FailedPost(objRequest As cWebRequest, iPort As Integer) As cWebRequest.cWebRequestResult
        Dim objHeaders As New cWebRequest.cHeaderInfo
        objHeaders.AddHeader("X-Api-Key", "k1")
        FailedPost = objRequest.DoPostRequest("http://127.0.0.1:" & iPort & "/sales", objHeaders, "{""total"":12.5}", "application/json; charset=utf-8", "application/json")
        Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, FailedPost.m_eErrorCode)
    End Function

    <Fact>
    Public Sub SavesAFailedPostAndResendsItWhenTheServerIsUp()
        Dim szAppPath As String = cTestServer.NewFolder
        Dim iPort As Integer = cTestServer.FreePort
        Dim objRequest As New cWebRequest(szAppPath, "1.0")

        ' An empty file name makes SaveFailedRequest create a new file under FailedHttp in the app
        ' folder. The 0 is the try count stored with it.
        objRequest.SaveFailedRequest(FailedPost(objRequest, iPort), String.Empty, 0)
        Dim arrFiles() As String = IO.Directory.GetFiles(szAppPath & "FailedHttp")
        Assert.Single(arrFiles)

        ' The server opens on the failed post's port only after the save. The resend goes out with
        ' the saved method, path, headers and body, and on success the file is deleted.
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 200, "text/plain", "saved"), iPort)
            Dim objRet = objRequest.ResendFailedRequest(arrFiles(0))

            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eNoError, objRet.m_eErrorCode)
            Assert.Equal("POST", objServer.m_szMethod)
            Assert.Equal("/sales", objServer.m_szPath)
            Assert.Equal("k1", objServer.m_objHeaders("X-Api-Key"))
            Assert.Equal("application/json; charset=utf-8", objServer.m_objHeaders("Content-Type"))
            Assert.Equal("application/json", objServer.m_objHeaders("Accept"))
            Assert.Equal("{""total"":12.5}", objServer.m_szBody)
            Assert.False(IO.File.Exists(arrFiles(0)))
        End Using
    End Sub

    <Fact>
    Public Sub ResendFailureRaisesTrysAndMovesTheFileAfter120()
        Dim szAppPath As String = cTestServer.NewFolder
        Dim objRequest As New cWebRequest(szAppPath, "1.0")
        Dim objFailed = FailedPost(objRequest, cTestServer.FreePort)

        objRequest.SaveFailedRequest(objFailed, String.Empty, 4)
        Dim szFile As String = IO.Directory.GetFiles(szAppPath & "FailedHttp")(0)
        objRequest.ResendFailedRequest(szFile)
        ' The file was saved with 4 tries, and one failed resend writes the count back as 5 on a
        ' line made of "TRYS", Chr(3) and the number.
        Assert.Contains("TRYS" & Chr(3) & "5", IO.File.ReadAllLines(szFile))

        ' The same file is saved again with 120 tries. Another failed resend then moves it into
        ' FailedHttp\CantSend instead of rewriting it.
        objRequest.SaveFailedRequest(objFailed, szFile, 120)
        objRequest.ResendFailedRequest(szFile)
        Assert.False(IO.File.Exists(szFile))
        Assert.True(IO.File.Exists(IO.Path.Combine(szAppPath, "FailedHttp", "CantSend", IO.Path.GetFileName(szFile))))
    End Sub
End Class
