''' <summary>
''' Jobs 9 and 10: a SOAP call, and a form post answered in XML.
''' </summary>
Public Class cSoapTests
    <Fact>
    Public Sub SoapRequestSendsTheJoinedEnvelopeAndLoadsTheReply()
        Dim objStub As New StubServer.cStubServer(0, cTestServer.NewFolder)
        objStub.Start()
        Try
            ' The stub echoes each request as XML, so the test can read back exactly what
            ' DoSoapRequest sent.
            Dim objSoap As New cWebRequest.cSoapRequest(cTestServer.NewFolder, 10, "http://127.0.0.1:" & objStub.Port & "/stock.asmx", "urn:GetStock", "1.0")
            ' The envelope is added in two lines. The body assert below expects them joined with
            ' nothing between them.
            objSoap.AddSoapXMLLine("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>")
            objSoap.AddSoapXMLLine("<GetStock><Sku>42</Sku></GetStock></soap:Body></soap:Envelope>")

            Dim objRet = objSoap.DoSoapRequest()

            Assert.False(objRet.m_bError, objRet.m_szError)
            ' These paths follow the stub's echo layout, whose header element names drop the
            ' dashes, so Content-Type appears as ContentType.
            Assert.Equal("POST", objRet.m_XMLDoc.SelectSingleNode("/echo/method").InnerText)
            Assert.Equal("text/xml; charset=utf-8", objRet.m_XMLDoc.SelectSingleNode("/echo/ContentType").InnerText)
            Assert.Equal("urn:GetStock", objRet.m_XMLDoc.SelectSingleNode("/echo/SOAPAction").InnerText)
            Assert.Equal("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><GetStock><Sku>42</Sku></GetStock></soap:Body></soap:Envelope>", objRet.m_XMLDoc.SelectSingleNode("/echo/body").InnerText)
        Finally
            objStub.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SoapHtmlErrorKeepsTheTextBetweenTheBodyTags()
        ' A 500 reply with an HTML page. The expected error is only the text between the BODY
        ' tags, with no tags and no line break.
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 500, "text/html", "<HTML><HEAD><TITLE>Error</TITLE></HEAD>" & vbCrLf & "<BODY>Stock service down</BODY></HTML>"))
            Dim objRet = New cWebRequest.cSoapRequest(cTestServer.NewFolder, 10, objServer.m_szUrl, "urn:GetStock", "1.0").DoSoapRequest()
            Assert.True(objRet.m_bError)
            Assert.Equal("Stock service down", objRet.m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub FormPostIsAnsweredInXml()
        Dim objStub As New StubServer.cStubServer(0, cTestServer.NewFolder)
        objStub.Start()
        Try
            Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")
            Dim objRet = objRequest.SendSOAPAction("http://127.0.0.1:" & objStub.Port & "/lookup", "sku=42&store=7")

            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eNoError, objRet.m_eErrorCode)
            Assert.Equal("application/x-www-form-urlencoded", objRequest.GetXMLValue(objRet.m_objXML, "ContentType"))
            Assert.Equal("sku=42&store=7", objRequest.GetXMLValue(objRet.m_objXML, "body"))
        Finally
            objStub.Stop()
        End Try

        ' A 200 reply in plain text cannot load as XML, so the result is an error whose message
        ' starts with "(#5) XML Load Error".
        Using objServer As New cTestServer(Sub(c) cTestServer.Reply(c, 200, "text/plain", "not xml"))
            Dim objRet = New cWebRequest(cTestServer.NewFolder, "1.0").SendSOAPAction(objServer.m_szUrl, "sku=42")
            Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objRet.m_eErrorCode)
            Assert.StartsWith("(#5) XML Load Error", objRet.m_szError)
        End Using
    End Sub
End Class
