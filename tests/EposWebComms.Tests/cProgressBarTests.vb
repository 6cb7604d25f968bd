''' <summary>
''' Job 11: show a reply's progress.
''' </summary>
Public Class cProgressBarTests
    Private Shared Function NewServer() As cTestServer
        ' The reply is 3 × 6144 = 18432 "x" characters, and Reply sets Content-Length, so the full
        ' size is known before the body arrives.
        Return New cTestServer(Sub(c) cTestServer.Reply(c, 200, "text/plain", New String("x"c, 3 * 6144)))
    End Function

    <Fact>
    Public Sub BarIsShownAndReaches100()
        ' The bar starts hidden, so the test can check that the request itself shows it.
        Using objServer As cTestServer = NewServer(), objBar As New Windows.Forms.ProgressBar With {.Visible = False}
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0") With {.ProgressBar = objBar}
            objRequest.DoGETRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty)
            Assert.True(objBar.Visible)
            Assert.Equal(100, objBar.Value)
        End Using
    End Sub

    <Fact>
    Public Sub BarOnTheFormThreadIsUpdatedFromAnotherThread()
        ' The bar sits on a shown form owned by the test thread, while the request runs on another
        ' thread. The loop pumps messages with DoEvents so updates passed to the form thread can
        ' run, and the 15 second limit stops a hang.
        Using objServer As cTestServer = NewServer(), objForm As New Windows.Forms.Form
            Dim objBar As New Windows.Forms.ProgressBar
            objForm.Controls.Add(objBar)
            objForm.Show()
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0") With {.ProgressBar = objBar}
            Dim objThread As New Threading.Thread(Sub() objRequest.DoGETRequest(objServer.m_szUrl, Nothing, String.Empty, String.Empty))
            objThread.Start()
            Dim dtEnd As DateTime = DateTime.Now.AddSeconds(15)
            While objThread.IsAlive AndAlso DateTime.Now < dtEnd
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.False(objThread.IsAlive)
            Assert.Equal(100, objBar.Value)
        End Using
    End Sub
End Class
