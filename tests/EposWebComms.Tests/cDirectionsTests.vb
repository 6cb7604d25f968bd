''' <summary>
''' Job 8: driving directions, through http_proxy pointed at the stub server.
''' </summary>
Public Class cDirectionsTests
    <Fact>
    Public Sub DirectionsComeThroughTheProxy()
        ' Port 0 lets the system choose a free port, which Port reads back once the listener has
        ' started.
        Dim objStub As New StubServer.cStubServer(0, cTestServer.NewFolder)
        objStub.Start()
        ' http_proxy is set for the whole process, so the directions call reaches the stub. The
        ' Finally clears it so that later tests connect directly.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & objStub.Port)
        Try
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")
            Dim objRet = objRequest.GetDirections("Leeds", "York")

            Assert.Equal("OK", objRet.Status)
            Assert.Equal(2, objRet.m_arrDirections.Length)
            ' The stub wraps the place names in <b> and adds a <div>. The expected arrays show the
            ' tags removed and the div's text turned into a separate instruction line.
            Assert.Equal({"Head out of Leeds"}, objRet.m_arrDirections(0).m_szInstructions)
            Assert.Equal({"Drive on to York", "Destination will be on the right"}, objRet.m_arrDirections(1).m_szInstructions)
            Assert.Equal("DRIVING", objRet.m_arrDirections(1).m_szTravelMode)
            Assert.Equal(objRet.m_arrDirections.Sum(Function(d) d.m_dMeters), objRet.m_dTotalMeters)
            Assert.Equal(objRet.m_arrDirections.Sum(Function(d) d.m_dDurationSeconds), objRet.m_dTotalSeconds)
            Assert.True(objRet.TotalMiles > 0 And objRet.TotalMins > 0)

            objRet = objRequest.GetDirections("Leeds", String.Empty)
            ' An empty destination makes the stub send INVALID_REQUEST with no route, so no
            ' direction steps are expected.
            Assert.Equal("INVALID_REQUEST", objRet.Status)
            Assert.Null(objRet.m_arrDirections)
        Finally
            Environment.SetEnvironmentVariable("http_proxy", Nothing)
            objStub.Stop()
        End Try
    End Sub
End Class
