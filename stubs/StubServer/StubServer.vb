''' <summary>
''' Stand-in for the servers that EposWebComms talks to and that can't be had here: the
''' point-of-sale back end (any request, answered with an echo of what arrived), a web server that
''' lists a folder in IIS's directory-browsing format (GET /files/...), and the public directions
''' web service (GET .../maps/api/directions/xml, reached by pointing http_proxy here). Every reply
''' is worked out from the request and the real folder. It listens on 127.0.0.1 only, and takes
''' requests sent to it as an HTTP proxy too.
''' </summary>
Public Class cStubServer
    Private m_objListener As TcpListener
    Private m_szFolder As String

    Public Sub New(iPort As Integer, szFolder As String)
        m_objListener = New TcpListener(IPAddress.Loopback, iPort)
        m_szFolder = szFolder
    End Sub

    Public Shared Sub Main(args() As String)
        Dim iPort As Integer = 8080
        Dim szFolder As String = Environment.CurrentDirectory
        If args.Length > 0 Then iPort = CInt(args(0))
        If args.Length > 1 Then szFolder = args(1)

        Dim objServer As New cStubServer(iPort, szFolder)
        objServer.Start()
        Console.WriteLine("Stub server on http://127.0.0.1:" & objServer.Port & "/, files from " & szFolder)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(m_objListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        m_objListener.Start()
        Dim objThread As New Thread(AddressOf AcceptClients)
        objThread.IsBackground = True
        objThread.Start()
    End Sub

    Public Sub [Stop]()
        Try
            m_objListener.Stop()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AcceptClients()
        While True
            Dim objClient As TcpClient
            Try
                objClient = m_objListener.AcceptTcpClient()
            Catch ex As Exception
                Exit While
            End Try
            ThreadPool.QueueUserWorkItem(AddressOf HandleClient, objClient)
        End While
    End Sub

    ''' <summary>
    ''' Reads one request (request line, headers, and a body of Content-Length bytes), answers it
    ''' and closes the connection.
    ''' </summary>
    Private Sub HandleClient(objState As Object)
        Dim objClient As TcpClient = DirectCast(objState, TcpClient)
        Try
            Dim objStream As NetworkStream = objClient.GetStream()
            Dim objHead As New StringBuilder
            While Not objHead.ToString.EndsWith(vbCrLf & vbCrLf)
                Dim iByte As Integer = objStream.ReadByte()
                If iByte < 0 Then Exit While
                objHead.Append(ChrW(iByte))
            End While

            Dim arrLines() As String = objHead.ToString.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim arrRequest() As String = arrLines(0).Split(" "c)
            Dim objHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For iCnt As Integer = 1 To arrLines.Length - 1
                Dim iColon As Integer = arrLines(iCnt).IndexOf(":")
                If iColon > 0 Then objHeaders(arrLines(iCnt).Substring(0, iColon).Trim) = arrLines(iCnt).Substring(iColon + 1).Trim
            Next

            ' A 100 Continue is sent back whenever an Expect header arrives, whatever its value,
            ' and before the body is read.
            If objHeaders.ContainsKey("Expect") Then
                Dim arrContinue() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                objStream.Write(arrContinue, 0, arrContinue.Length)
            End If

            Dim iLength As Integer = 0
            ' Only a Content-Length body is read. A chunked body, which a real HTTP server would
            ' decode, stays unread here, and the echo then shows an empty body.
            If objHeaders.ContainsKey("Content-Length") Then iLength = CInt(objHeaders("Content-Length"))
            Dim arrBody(iLength - 1) As Byte
            Dim iRead As Integer = 0
            While iRead < iLength
                Dim iNow As Integer = objStream.Read(arrBody, iRead, iLength - iRead)
                If iNow <= 0 Then Exit While
                iRead += iNow
            End While

            Dim iStatus As Integer = 200
            Dim szContentType As String = "text/xml; charset=utf-8"
            Dim arrReply() As Byte = Answer(arrRequest(0), New Uri(New Uri("http://127.0.0.1/"), arrRequest(1)), objHeaders, arrBody, iStatus, szContentType)

            ' Every status other than 200 goes out with the reason "Not Found". Each connection
            ' carries one request and is then closed, where real servers can keep it open for
            ' more.
            Dim szReplyHead As String = "HTTP/1.1 " & iStatus & " " & If(iStatus = 200, "OK", "Not Found") & vbCrLf &
                "Content-Type: " & szContentType & vbCrLf & "Content-Length: " & arrReply.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
            Dim arrReplyHead() As Byte = Encoding.ASCII.GetBytes(szReplyHead)
            objStream.Write(arrReplyHead, 0, arrReplyHead.Length)
            objStream.Write(arrReply, 0, arrReply.Length)
            objStream.Flush()
        Catch ex As Exception
            Console.WriteLine("Stub server: " & ex.Message)
        End Try
        objClient.Close()
    End Sub

    Private Function Answer(szMethod As String, objUri As Uri, objHeaders As Dictionary(Of String, String), arrBody() As Byte, ByRef iStatus As Integer, ByRef szContentType As String) As Byte()
        Dim szPath As String = Uri.UnescapeDataString(objUri.AbsolutePath)

        If szMethod = "GET" AndAlso (szPath = "/files" OrElse szPath.StartsWith("/files/")) Then
            Dim szLocal As String = Path.Combine(m_szFolder, szPath.Substring(6).Trim("/"c).Replace("/"c, Path.DirectorySeparatorChar))
            If Directory.Exists(szLocal) Then
                szContentType = "text/html; charset=utf-8"
                Return Encoding.UTF8.GetBytes(GetListing(szLocal, szPath.TrimEnd("/"c)))
            ElseIf File.Exists(szLocal) Then
                szContentType = System.Web.MimeMapping.GetMimeMapping(szLocal)
                Return File.ReadAllBytes(szLocal)
            End If

            iStatus = 404
            szContentType = "text/html; charset=utf-8"
            Return Encoding.UTF8.GetBytes("<html><head><title>404 Not Found</title></head><body><h1>404 Not Found</h1><p>" & szPath & " was not found.</p></body></html>")
        End If

        ' Any host is answered if the path ends this way. The reply is built from the lengths of
        ' the names rather than a route, and it carries only status, steps and totals, far fewer
        ' fields than the real directions service returns.
        If szMethod = "GET" AndAlso szPath.EndsWith("/maps/api/directions/xml") Then
            Dim objQuery As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(objUri.Query)
            Return GetDirections(objQuery("origin"), objQuery("destination"))
        End If

        Return WriteXml(Sub(objXml)
                            objXml.WriteStartElement("echo")
                            objXml.WriteElementString("method", szMethod)
                            objXml.WriteElementString("path", objUri.PathAndQuery)
                            For Each szHeader As String In New String() {"Content-Type", "Accept", "SOAPAction", "X-Pos-Details", "User-Agent"}
                                Dim szValue As String = String.Empty
                                objHeaders.TryGetValue(szHeader, szValue)
                                objXml.WriteElementString(szHeader.Replace("-", ""), szValue)
                            Next
                            objXml.WriteElementString("body", Encoding.UTF8.GetString(arrBody))
                            objXml.WriteEndElement()
                        End Sub)
    End Function

    ''' <summary>
    ''' One line a folder entry, each ending in "&lt;br&gt;": date, time, size (or &amp;lt;dir&amp;gt;) and link.
    ''' </summary>
    Private Function GetListing(szLocal As String, szUrlPath As String) As String
        Dim objHtml As New StringBuilder
        objHtml.Append("<html><head><title>" & szUrlPath & "/</title></head><body><H1>" & szUrlPath & "/</H1><hr>" & vbCrLf & vbCrLf & "<pre>")
        objHtml.Append("<A HREF=""" & szUrlPath.Substring(0, szUrlPath.LastIndexOf("/") + 1) & """>[To Parent Directory]</A><br><br>" & vbCrLf)

        For Each objInfo As FileSystemInfo In New DirectoryInfo(szLocal).GetFileSystemInfos()
            Dim szSize As String = "&lt;dir&gt;"
            If TypeOf objInfo Is FileInfo Then szSize = DirectCast(objInfo, FileInfo).Length.ToString
            objHtml.AppendFormat(CultureInfo.InvariantCulture, " {0:M/d/yyyy} {0,8:h:mm tt} {1,12} <A HREF=""{2}/{3}"">{3}</A><br>" & vbCrLf, objInfo.LastWriteTime, szSize, szUrlPath, objInfo.Name)
        Next

        objHtml.Append("</pre><hr></body></html>")
        Return objHtml.ToString
    End Function

    ''' <summary>
    ''' No routing: one leg of two steps, leaving the origin and arriving at the destination, each
    ''' 400 m long a letter of its place's name at 10 m a second.
    ''' </summary>
    Private Function GetDirections(szOrigin As String, szDestination As String) As Byte()
        Return WriteXml(Sub(objXml)
                            objXml.WriteStartElement("DirectionsResponse")
                            If String.IsNullOrEmpty(szOrigin) OrElse String.IsNullOrEmpty(szDestination) Then
                                objXml.WriteElementString("status", "INVALID_REQUEST")
                            Else
                                objXml.WriteElementString("status", "OK")
                                objXml.WriteStartElement("route")
                                objXml.WriteStartElement("leg")
                                Dim iMeters1 As Integer = 400 * szOrigin.Length
                                Dim iMeters2 As Integer = 400 * szDestination.Length
                                WriteStep(objXml, iMeters1, "Head out of <b>" & szOrigin & "</b>", "straight")
                                WriteStep(objXml, iMeters2, "Drive on to <b>" & szDestination & "</b><div style=""font-size:0.9em"">Destination will be on the right</div>", "keep-right")
                                WriteValue(objXml, "duration", (iMeters1 + iMeters2) \ 10, " secs")
                                WriteValue(objXml, "distance", iMeters1 + iMeters2, " m")
                                objXml.WriteEndElement()
                                objXml.WriteEndElement()
                            End If
                            objXml.WriteEndElement()
                        End Sub)
    End Function

    Private Sub WriteStep(objXml As XmlWriter, iMeters As Integer, szInstructions As String, szManeuver As String)
        objXml.WriteStartElement("step")
        objXml.WriteElementString("travel_mode", "DRIVING")
        WriteValue(objXml, "duration", iMeters \ 10, " secs")
        objXml.WriteElementString("html_instructions", szInstructions)
        WriteValue(objXml, "distance", iMeters, " m")
        objXml.WriteElementString("maneuver", szManeuver)
        objXml.WriteEndElement()
    End Sub

    Private Sub WriteValue(objXml As XmlWriter, szName As String, iValue As Integer, szUnit As String)
        objXml.WriteStartElement(szName)
        objXml.WriteElementString("value", iValue.ToString)
        objXml.WriteElementString("text", iValue & szUnit)
        objXml.WriteEndElement()
    End Sub

    Private Function WriteXml(objWrite As Action(Of XmlWriter)) As Byte()
        Dim ms As New MemoryStream
        Using objXml As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            objWrite(objXml)
        End Using
        Return ms.ToArray
    End Function
End Class
