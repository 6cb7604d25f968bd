' Wraps HttpClient in blocking calls: each one builds a fresh client, sends one request, reads the
' whole reply into a cWebRequestResult and disposes the client. Helpers built on these calls fetch
' directions, parse directory listings, download files and images, and post SOAP data. Each
' request method runs InitWebRequest, starts the task with a new cancellation token and waits on
' it. It passes a completed response to HandleResponseStream, then calls SetErrorVars and ends
' with CloseWebRequest. The client and token live in instance fields, so calls on one instance
' must not overlap; cMultiWebRequest gives each threaded request its own instance, and
' DoThreadWork starts and polls the keyed table that AddThreadRequest fills. Failed requests can
' be written to text files under the application path and replayed later by ResendFailedRequest,
' which keeps a retry count inside the file.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' InitWebRequest and SetTimeOut read DisableRedirect, TimeOutSeconds, UserAgent, CompanyCode,
''' Location and Terminal each time a request starts, so a change applies to the next request, not
''' to one already in flight.
''' </summary>
Public Class cWebRequest
    ''' <summary>
    ''' Has the same signature as UpdateProgressBar, so that method can re-invoke itself on the
    ''' control's own thread.
    ''' </summary>
    Private Delegate Sub DelegateUpdateProgressBar(objControl As Windows.Forms.ProgressBar, iVal As Integer)
    ''' <summary>
    ''' Optional; when set, HandleResponseStream resets it to 0 and moves it toward 100 as the body
    ''' is read. Nothing turns progress reporting off.
    ''' </summary>
    Public Property ProgressBar As Windows.Forms.ProgressBar
    ''' <summary>
    ''' Maps a caller-chosen key to a cMultiWebRequest. It stays Nothing until AddThreadRequest or
    ''' ClearThradRequests creates it.
    ''' </summary>
    Private m_arrThreadRequests As Hashtable = Nothing
    ''' <summary>
    ''' Raw value as set. Reads go through TimeOutSeconds, which raises it to MinTimeout, but the
    ''' instant-start path in AddThreadRequest passes this raw field.
    ''' </summary>
    Private m_iTimeoutSeconds As Integer
    ''' <summary>
    ''' Floor applied by the TimeOutSeconds getter, 10 seconds unless changed through MinTimeout.
    ''' </summary>
    Private m_iMinTimeOut As Integer = 10
    Private m_szUserAgent As String
    Private m_szLocation As String
    Private m_szCompanyCode As String
    Private m_iTerminal As Integer
    ''' <summary>
    ''' When True, automatic redirects are turned off. A 3xx reply then comes back as is, and
    ''' because it is not a success status HandleResponseStream records it as an error.
    ''' </summary>
    Private m_bDisableRedirect As Boolean = False
    ''' <summary>
    ''' Joined directly with "FailedHttp" and no separator, so it is expected to end with a path
    ''' separator.
    ''' </summary>
    Private m_szAppPath As String = String.Empty
    Private m_szVersionString As String = String.Empty
    ''' <summary>
    ''' Client, handler and token of the request in progress. Each request method replaces them, and
    ''' AbortRequests acts on whichever client is current.
    ''' </summary>
    Private m_objWebRequest As HttpClient = Nothing
    Private m_objClientHandler As HttpClientHandler = Nothing
    Private m_objCancelToken As CancellationTokenSource = Nothing

    ''' <summary>
    ''' The version string feeds the UserAgent fallback. The app path locates the FailedHttp folder
    ''' used by SaveFailedRequest and ResendFailedRequest.
    ''' </summary>
    Public Sub New(szAppPath As String, szVersionString As String)
        m_szAppPath = szAppPath
        m_szVersionString = szVersionString
    End Sub

    Public Property DisableRedirect As Boolean
        Get
            Return m_bDisableRedirect
        End Get
        Set(value As Boolean)
            m_bDisableRedirect = value
        End Set
    End Property

    ''' <summary>
    ''' Closes and disposes the stream, ignoring errors from either step. Through ByRef it then sets
    ''' the caller's variable to Nothing, so the stream cannot be used again.
    ''' </summary>
    Private Shared Sub CloseMemoryStream(ByRef ms As MemoryStream)

        If Not ms Is Nothing Then
            Try
                ms.Close()
            Catch ex As Exception
            End Try

            Try
                ms.Dispose()
            Catch ex As Exception
            End Try

            ms = Nothing
        End If
    End Sub

    Public Function GetDirections(szStart As String, szEnd As String) As cGetDirectionsResult
        Dim objRet As New cGetDirectionsResult
        ' szStart and szEnd are inserted into the query string as given, with no URL encoding.
        Dim szURL As String = "http://maps.googleapis.com/maps/api/directions/xml?origin=" + szStart + "&destination=" + szEnd + "&sensor=false&units=imperial"
        Dim objReply As cWebRequestResult = Me.DoGETRequest(szURL, Nothing, String.Empty, String.Empty)

        If objReply.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            'Lets decode the XML Returned
            Dim objDoc As New XmlDocument
            Dim bLoaded As Boolean = False

            ' Parses the raw bytes rather than m_szData, so XmlDocument reads the encoding from
            ' the document itself instead of relying on the charset-based decoding in
            ' HandleResponseStream.
            Dim ms As New MemoryStream(objReply.m_arrBytes)
            Try
                objDoc.Load(ms)
                bLoaded = True
            Catch ex As Exception
                bLoaded = False
            End Try
            CloseMemoryStream(ms)

            If bLoaded Then
                'Should have one top level "DirectionsResponse" node
                For Each objInspectNode As XmlNode In objDoc.ChildNodes
                    For Each objDirectionsNode As XmlNode In objInspectNode.ChildNodes
                        Dim szName As String = objDirectionsNode.Name.ToLower

                        If szName = "status" Then
                            ' A status element holds only text. GetNodeVal finds no "value" child
                            ' and falls back to the node's own first child, so <status>OK</status>
                            ' gives "OK".
                            objRet.Status = GetNodeVal(objDirectionsNode, "value")
                        End If

                        For Each objRouteNode As XmlNode In objDirectionsNode.ChildNodes
                            For Each objLegNode As XmlNode In objRouteNode.ChildNodes
                                Dim szLegNodeName As String = objLegNode.Name.ToLower

                                Select Case szLegNodeName
                                    Case "step"
                                        Dim objRes As New cGetDirectionsResult.cDirectionResult
                                        objRes.m_szTravelMode = GetNodeVal(objLegNode, "travel_mode")
                                        ' For
                                        ' <duration><value>95</value><text>…</text></duration>,
                                        ' GetNodeVal takes the first child <value> and returns its
                                        ' text "95", which CDbl turns into 95 seconds. Distance is
                                        ' read the same way, in meters.
                                        objRes.m_dDurationSeconds = CDbl(GetNodeVal(objLegNode, "duration"))
                                        objRes.m_szHTMLInstructions = GetNodeVal(objLegNode, "html_instructions")
                                        objRes.m_dMeters = CDbl(GetNodeVal(objLegNode, "distance"))
                                        objRes.m_szManeuver = GetNodeVal(objLegNode, "maneuver")
                                        ' AddDirection also splits the HTML instructions into
                                        ' plain-text pieces before storing the step.
                                        objRet.AddDirection(objRes)

                                    ' Leg totals. The string from GetNodeVal is converted to
                                    ' Double on assignment; with several legs each later one
                                    ' overwrites these, so the last leg's totals remain.
                                    Case "duration" 'Essentially total time
                                        objRet.m_dTotalSeconds = GetNodeVal(objLegNode, "value")

                                    Case "distance" 'Essentially total distance
                                        objRet.m_dTotalMeters = GetNodeVal(objLegNode, "value")
                                End Select
                            Next 'Inspect each leg node
                        Next 'Inspect each route node
                    Next 'Inspect each directions node
                Next  'Should have one child node - The "DirectionsResponse" node
            End If
        Else
            ' The request failed: the error text is copied and the directions stay empty.
            objRet.m_eErrorCode = cGetDirectionsResult.eNumErrorCodes.eError
            objRet.ErrorMessage = objReply.m_szError
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' Aborts every tracked request and then empties the table. Errors thrown while aborting are
    ''' swallowed so that Clear still runs. When no table exists yet, an empty one is created, so
    ''' later lookups simply find nothing.
    ''' </summary>
    Public Sub ClearThradRequests()
        If Not m_arrThreadRequests Is Nothing Then
            Try
                If m_arrThreadRequests.Count > 0 Then
                    For Each objDic As DictionaryEntry In m_arrThreadRequests
                        Dim objReq As cMultiWebRequest = DirectCast(objDic.Value, cMultiWebRequest)
                        objReq.Abort()
                    Next
                End If
            Catch ex As Exception
            End Try

            Me.m_arrThreadRequests.Clear()
        Else : m_arrThreadRequests = New Hashtable
        End If
    End Sub

    ''' <summary>
    ''' Adds or updates the entry under szKey without starting it; DoThreadWork starts it later. A
    ''' reused key keeps its original m_szType, so a key first added by the POST overload stays a
    ''' POST, and an entry that already completed is not run again because m_bComplete is never
    ''' reset.
    ''' </summary>
    Public Sub AddThreadRequest(sURL As String, objHeaderInfo As cHeaderInfo, szContent As String, szAccept As String, szKey As String)

        If Me.m_arrThreadRequests Is Nothing Then
            m_arrThreadRequests = New Hashtable
        End If

        Dim objNew As cMultiWebRequest = Nothing

        If Me.m_arrThreadRequests.ContainsKey(szKey) Then
            objNew = DirectCast(Me.m_arrThreadRequests(szKey), cMultiWebRequest)
        Else
            objNew = New cMultiWebRequest
            objNew.m_szType = "GET"
            m_arrThreadRequests.Add(szKey, objNew)
        End If

        objNew.m_szKey = szKey
        objNew.m_szURL = sURL
        objNew.m_objHeaderInfo = objHeaderInfo
        objNew.m_szContent = szContent
        objNew.m_szAccept = szAccept
    End Sub

    ''' <summary>
    ''' Same keyed add-or-update as the GET overload, plus a body, and it can start the request at
    ''' once.
    ''' </summary>
    Public Sub AddThreadRequest(sURL As String, objHeaderInfo As cHeaderInfo, szContent As String, szAccept As String, szKey As String, szPostData As String, bInstantStart As Boolean)
        If Me.m_arrThreadRequests Is Nothing Then
            m_arrThreadRequests = New Hashtable
        End If

        Dim objNew As cMultiWebRequest = Nothing
        If Me.m_arrThreadRequests.ContainsKey(szKey) Then
            objNew = DirectCast(Me.m_arrThreadRequests(szKey), cMultiWebRequest)
        Else
            objNew = New cMultiWebRequest
            objNew.m_szType = "POST"
            m_arrThreadRequests.Add(szKey, objNew)
        End If

        objNew.m_szPostData = szPostData
        objNew.m_szKey = szKey
        objNew.m_szURL = sURL
        objNew.m_objHeaderInfo = objHeaderInfo
        objNew.m_szContent = szContent
        objNew.m_szAccept = szAccept

        If bInstantStart Then
            ' Starts only an entry that is neither finished nor running. It passes the raw
            ' m_iTimeoutSeconds: with 0, DoWork leaves the worker's own instance at its default,
            ' which the TimeOutSeconds getter turns into MinTimeout (10 s).
            If Not objNew.m_bComplete AndAlso Not objNew.ThreadStarted Then
                objNew.Start(Me.m_iTimeoutSeconds, Me.m_szAppPath, Me.m_szVersionString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the entry itself, or Nothing for an unknown key or an empty table; callers check
    ''' m_bComplete before using m_objResult.
    ''' </summary>
    Public Function GetThreadResult(szKey As String) As cMultiWebRequest
        Dim objReturn As cMultiWebRequest = Nothing

        If Not Me.m_arrThreadRequests Is Nothing Then
            If Me.m_arrThreadRequests.ContainsKey(szKey) Then
                objReturn = DirectCast(Me.m_arrThreadRequests(szKey), cMultiWebRequest)
            End If
        End If

        Return objReturn
    End Function

    ''' <summary>
    ''' m_objResult is Nothing while the worker is still running, and stays Nothing if the worker's
    ''' request threw.
    ''' </summary>
    Public Function GetWebRequestThreadResult(szKey As String) As cWebRequestResult
        Dim objCheck As cMultiWebRequest = Nothing

        If Not Me.m_arrThreadRequests Is Nothing Then
            If Me.m_arrThreadRequests.ContainsKey(szKey) Then
                objCheck = DirectCast(Me.m_arrThreadRequests(szKey), cMultiWebRequest)
                If Not objCheck Is Nothing Then Return objCheck.m_objResult
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' iTimeOutSeconds caps how long this call waits for all entries. iWebCallTimeout, szAppPath
    ''' and szVersionString go to each worker's own cWebRequest.
    ''' </summary>
    Public Function DoThreadWork(iTimeOutSeconds As Integer,
                                 iWebCallTimeout As Integer,
                                 szAppPath As String, szVersionString As String) As Hashtable
        If Not Me.m_arrThreadRequests Is Nothing AndAlso Me.m_arrThreadRequests.Count > 0 Then

            Dim objCheck As cMultiWebRequest

            ' First pass: starts every entry that has not finished and has no thread. Entries
            ' started earlier by the instant-start path are left running.
            For Each objCheckDic As DictionaryEntry In m_arrThreadRequests
                objCheck = DirectCast(objCheckDic.Value, cMultiWebRequest)
                'Need to start thread?
                If Not objCheck.m_bComplete Then
                    'Yes - Start thread
                    If Not objCheck.ThreadStarted Then
                        objCheck.Start(iWebCallTimeout, szAppPath, szVersionString)
                    End If
                End If
            Next

            'Wait for threads to finish - IF timeout reached just pressented what you have
            Dim dtTimeOut As DateTime = DateTime.Now.AddSeconds(iTimeOutSeconds)
            Dim iNotComplete As Integer = 0

            ' Polls every 200 ms, so a 3-second limit allows roughly 15 checks before giving up.
            While DateTime.Now < dtTimeOut
                iNotComplete = 0

                For Each objCheckDic As DictionaryEntry In m_arrThreadRequests
                    objCheck = DirectCast(objCheckDic.Value, cMultiWebRequest)
                    'Still running?
                    If Not objCheck.m_bComplete Then
                        iNotComplete += 1
                        ' Stops at the first unfinished entry, so iNotComplete only ever holds 0
                        ' or 1 and works as a flag.
                        Exit For
                    End If
                Next

                'All complete?
                If iNotComplete = 0 Then
                    'Yes - All complete - Finished
                    Exit While
                End If

                'No - Sleep and then recheck
                System.Threading.Thread.Sleep(200)
            End While
        End If

        ' Returns the table whether or not every entry finished. Unfinished requests keep running
        ' on their threads after the deadline, so callers must check m_bComplete on each entry.
        Return Me.m_arrThreadRequests
    End Function

    ''' <summary>
    ''' Returns the text of child element szfield, or of the node itself when no such child exists.
    ''' It looks at most two levels down through first children: the first child's value, or that
    ''' child's first child's value.
    ''' </summary>
    Private Shared Function GetNodeVal(objInspectNode As XmlNode, szfield As String) As String
        'record->lastname->#text > value
        Dim objEle As XmlElement = objInspectNode(szfield)

        If Not objEle Is Nothing Then
            If objEle.HasChildNodes Then
                Dim objNode As XmlNode = objEle.ChildNodes(0)
                If objNode Is Nothing Then Return String.Empty

                ' Used when the first child is an element, as with <duration><value>95</value>:
                ' the element's own Value is Nothing, so the text node beneath it supplies "95".
                If objNode.HasChildNodes Then
                    Dim objNode2 As XmlNode = objNode.ChildNodes(0)
                    If objNode2 Is Nothing Then Return String.Empty
                    Return objNode2.Value
                End If

                Return objNode.Value
            Else
                If Not objEle.Value Is Nothing Then
                    Return objEle.Value
                Else
                    If Not objEle.OuterXml Is Nothing Then
                        Return objEle.OuterXml
                    End If
                End If
            End If
        Else
            ' szfield is not a child of this node, so its own first child, or that child's first
            ' child, supplies the value instead.
            If objInspectNode.HasChildNodes Then
                Dim objNode As XmlNode = objInspectNode.ChildNodes(0)
                If objNode Is Nothing Then Return String.Empty

                If objNode.HasChildNodes Then
                    Dim objNode2 As XmlNode = objNode.ChildNodes(0)
                    If objNode2 Is Nothing Then Return String.Empty
                    Return objNode2.Value
                End If

                Return objNode.Value
            Else
                If Not objInspectNode.Value Is Nothing Then
                    Return objInspectNode.Value
                Else
                    If Not objInspectNode.OuterXml Is Nothing Then
                        Return objInspectNode.OuterXml
                    End If
                End If
            End If
        End If

        ' Reached only when both Value and OuterXml are Nothing.
        Return String.Empty
    End Function

#Region "Get Properties"
    ''' <summary>
    ''' Terminal, CompanyCode and Location are joined into the X-Pos-Details header by SetTimeOut.
    ''' </summary>
    Public Property Terminal As Integer
        Get
            Return m_iTerminal
        End Get
        Set(value As Integer)
            m_iTerminal = value
        End Set
    End Property

    Public Property CompanyCode As String
        Get
            ' Returns empty for Nothing, so SetTimeOut can test Length without a null check.
            If m_szCompanyCode Is Nothing Then Return String.Empty
            Return m_szCompanyCode
        End Get
        Set(value As String)
            m_szCompanyCode = value
        End Set
    End Property

    Public Property Location As String
        Get
            If m_szLocation Is Nothing Then Return String.Empty
            Return m_szLocation
        End Get
        Set(value As String)
            m_szLocation = value
        End Set
    End Property
#End Region

#Region "Closers"
    ''' <summary>
    ''' Same close-then-dispose pattern as CloseMemoryStream; the caller's variable is cleared
    ''' through ByRef.
    ''' </summary>
    Private Sub CloseDataStream(ByRef dataStream As Stream)
        If Not dataStream Is Nothing Then
            Try
                dataStream.Close()
            Catch ex As Exception
            End Try

            Try
                dataStream.Dispose()
            Catch ex As Exception
            End Try

            dataStream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only clears the caller's reference; the response object is not disposed here.
    ''' </summary>
    Private Sub CloseChannels(ByRef resp As HttpResponseMessage)
        If Not resp Is Nothing Then
            resp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Disposing the client also disposes the handler it was built with. Every request method calls
    ''' this at its end, so the next call always builds a fresh client.
    ''' </summary>
    Private Sub CloseWebRequest()
        If Not m_objWebRequest Is Nothing Then
            Try
                m_objWebRequest.Dispose()
            Catch ex As Exception
            End Try

            m_objWebRequest = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Builds a new handler and client on every call, replacing the shared fields. If the client
    ''' cannot be created, the error goes into objRet and m_objWebRequest stays Nothing.
    ''' </summary>
    Private Sub InitWebRequest(szURL As String, szAccept As String, szContentType As String, objHeader As cHeaderInfo, byteArray() As Byte, szMethod As String, ByRef objRet As cWebRequestResult)
        m_objClientHandler = New HttpClientHandler

        If Me.DisableRedirect Then
            m_objClientHandler.AllowAutoRedirect = False
        End If

        Try
            m_objWebRequest = New HttpClient(m_objClientHandler)
        Catch ex As Exception
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = ex.Message
            Me.CloseWebRequest()
        End Try

        If Not m_objWebRequest Is Nothing Then
            m_objWebRequest.DefaultRequestHeaders.Accept.Clear()    'Per OAuth Manual - REQUIRED

            ' Sent on every request regardless of the caller's headers.
            m_objWebRequest.DefaultRequestHeaders.Add("Pragma", "no-cache")

            If Not szAccept Is Nothing Then
                If szAccept.Length > 0 Then
                    Try
                        ' Add validates the value; a malformed Accept string throws and is dropped
                        ' silently, so the request goes out without it.
                        m_objWebRequest.DefaultRequestHeaders.Add("Accept", szAccept)
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' Despite its name, SetTimeOut also adds the User-Agent and X-Pos-Details headers.
            SetTimeOut(m_objWebRequest)

            If Not objHeader Is Nothing Then
                ' Set to False when any caller header is rejected; the request is still sent with
                ' the headers that were accepted.
                objRet.m_bHeadersOK = objHeader.InitHeaders(m_objWebRequest)
            Else : objRet.m_bHeadersOK = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fetches an HTML directory listing whose entries are separated by &lt;br&gt; and turns each
    ''' entry with a time, a positive size and a link into a cFileInfo.
    ''' </summary>
    Public Function GetFiles(szURL As String) As cGetFilesResult
        Dim objRet As New cGetFilesResult

        Dim objResp As cWebRequestResult = Me.DoGETRequest(szURL, Nothing, "", "")

        If objResp.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            If objResp.m_szData.Length > 0 Then
                ' Removing CR and LF leaves each entry as one run of text between <br> tags.
                Dim szTemp As String = objResp.m_szData.Replace(vbLf, "")
                szTemp = szTemp.Replace(vbCr, "")

                Dim iCheck As Integer = 0

                ' Ends when no more <br> is found; any text after the last <br> is never parsed.
                While iCheck >= 0
                    iCheck = szTemp.IndexOf("<br>")
                    If iCheck > -1 Then
                        Dim szLine As String = Mid(szTemp, 1, iCheck)
                        If szLine.Length > 0 Then
                            Dim szDate As String = String.Empty
                            Dim szTime As String = String.Empty
                            Dim szLength As String = String.Empty
                            Dim szFileName As String = String.Empty

                            ' The first colon belongs to the time, and the other fields are cut at
                            ' fixed offsets around it. Take a line with an 8-character date, two
                            ' spaces, "9:05 AM", two spaces, "1234 " and the link: the colon sits
                            ' at index 11, the time is Mid(line, 9, 9) = "  9:05 AM", the date is
                            ' Mid(line, 1, 8), and the length is Mid(line, 18) cut before "<" to "
                            ' 1234". All three are trimmed.
                            Dim iSrch As Integer = szLine.IndexOf(":")
                            If iSrch > -1 Then
                                szTime = Mid(szLine, iSrch - 2, 9)
                                szDate = Mid(szLine, 1, iSrch - 3)
                                szLength = Mid(szLine, iSrch + 7)
                                Dim iSrch2 As Integer = szLength.IndexOf("<")
                                If iSrch2 > -1 Then
                                    szLength = Mid(szLength, 1, iSrch2 - 1)
                                End If

                                szTime = Trim(szTime)
                                szDate = Trim(szDate)
                                szLength = Trim(szLength)

                                ' <A HREF=" is 9 characters, so Mid from iCheckLink + 10 (1-based)
                                ' starts just after the opening quote. Text up to "> is the link
                                ' target: <A HREF="/dir/a.txt"> gives "/dir/a.txt", which
                                ' GetFileName reduces to "a.txt".
                                Dim iCheckLink As Integer = szLine.IndexOf("<A HREF=")
                                If iCheckLink > -1 Then
                                    szFileName = Mid(szLine, iCheckLink + 10)
                                    Dim iSrch1_AFTERLink As Integer = szFileName.IndexOf(""">")
                                    If iSrch1_AFTERLink > -1 Then
                                        szFileName = Mid(szFileName, 1, iSrch1_AFTERLink)
                                    End If
                                End If

                                If szTime.Length > 0 Then
                                    If szTemp.Length > 0 Then
                                        Dim lLength As Long = StringToLong(szLength)
                                        ' StringToLong returns 0 for any size that is not numeric,
                                        ' so such entries are skipped along with zero-length
                                        ' files.
                                        If lLength > 0 Then
                                            Dim objNew As New cFileInfo
                                            ' The date is read month first and the time is then
                                            ' placed on that day. A part that cannot be parsed
                                            ' leaves DateTime's default value.
                                            Dim dtDate As DateTime = StringToDate_USFormatString(szDate)
                                            Dim dtTime As DateTime = StringToTime(dtDate, szTime)

                                            objNew.m_dtDateTime = dtTime
                                            objNew.m_lSize = lLength

                                            objNew.m_szFileName = GetFileName(szFileName)

                                            Dim iSize As Integer
                                            If objRet.m_arrFiles Is Nothing Then
                                                iSize = 0
                                            Else : iSize = objRet.m_arrFiles.Length
                                            End If

                                            ' The array grows by one per file and stays Nothing
                                            ' when no entry qualifies, so callers must check for
                                            ' Nothing.
                                            ReDim Preserve objRet.m_arrFiles(iSize)

                                            objRet.m_arrFiles(iSize) = objNew
                                        End If
                                    End If
                                End If

                            End If
                        End If

                        szTemp = Mid(szTemp, iCheck + 5)
                    End If
                End While
            End If
        Else
            ' Transport or HTTP failure: no listing is parsed.
            objRet.m_bError = True
            objRet.m_szError = objResp.m_szError
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' Keeps only the last path segment; any exception gives an empty name.
    ''' </summary>
    Private Function GetFileName(szFileName As String) As String
        Dim szRet As String = String.Empty
        Try
            szRet = System.IO.Path.GetFileName(szFileName)
        Catch ex As Exception
            szRet = String.Empty
        End Try
        Return szRet
    End Function

    ''' <summary>
    ''' Nothing, empty or non-numeric text all give 0, so a real 0 looks the same as a failure.
    ''' </summary>
    Private Function StringToInt(szTemp As String) As Integer
        Dim iRet As Integer = 0
        If Not szTemp Is Nothing Then
            If szTemp.Length > 0 Then
                Try
                    iRet = CInt(szTemp)
                Catch ex As Exception
                    iRet = 0
                End Try
            End If
        End If
        Return iRet
    End Function

    ''' <summary>
    ''' Places a time string on the day of dtDate. "H:MM" followed by AM or PM, or a 24-hour
    ''' "H:MM:SS", is accepted; anything else returns DateTime.MinValue.
    ''' </summary>
    Private Function StringToTime(dtDate As DateTime, szTime As String) As DateTime
        Dim dtRet As DateTime                       '  12:00
        Dim parts() As String = szTime.Split(":")   '   16:33AM
        Dim szHour, szMins, szSecs As String
        Dim szType As String = String.Empty

        If szTime.ToUpper.EndsWith("AM") Then
            szType = "AM"
            szTime = Mid(szTime, 1, szTime.Length - 2)
        End If

        If szTime.ToUpper.EndsWith("PM") Then
            szType = "PM"
            szTime = Mid(szTime, 1, szTime.Length - 2)
        End If

        If szType.Length > 0 Then
            'Have AM or PM - S/B HH:MM
            parts = szTime.Split(":")
            If parts.Length = 2 Then
                szHour = parts(0)
                szMins = parts(1)
                Dim iHour As Integer = StringToInt(szHour)
                Dim iMins As Integer = StringToInt(szMins)

                ' 12-hour to 24-hour conversion: "1:30PM" gives hour 13, "12:15AM" gives hour 0,
                ' and "12:15PM" stays at 12.
                If szType = "PM" Then
                    If iHour < 12 Then iHour += 12
                ElseIf iHour = 12 Then
                    iHour = 0
                End If

                Try
                    dtRet = New DateTime(dtDate.Year, dtDate.Month, dtDate.Day, iHour, iMins, 0)
                Catch ex As Exception
                End Try
            End If
        Else
            'No AM or PM - S/B HH:mm:ss
            If parts.Length = 3 Then
                szHour = parts(0)
                szMins = parts(1)
                szSecs = parts(2)
                Try
                    dtRet = New DateTime(dtDate.Year, dtDate.Month, dtDate.Day, CInt(szHour), CInt(szMins), CInt(szSecs))
                Catch ex As Exception
                End Try
            End If
        End If

        ' dtRet is never assigned when no branch matches or the DateTime constructor throws (for
        ' example, hour 25), so it is DateTime.MinValue.
        Return dtRet
    End Function

    ''' <summary>
    ''' Reads month, day and year in that order, trying "/" as the separator first and "-" second.
    ''' Anything that fails to parse returns DateTime.MinValue.
    ''' </summary>
    Private Shared Function StringToDate_USFormatString(szDate As String) As DateTime
        Dim dtRet As DateTime
        Dim parts() As String = szDate.Split("/")
        Dim szDay As String
        Dim szMonth As String
        Dim szYear As String

        If parts.Length = 3 Then
            'MM/DD/YY format
            szMonth = parts(0)
            szDay = parts(1)
            szYear = parts(2)

            Try
                dtRet = New DateTime(CInt(szYear), CInt(szMonth), CInt(szDay), 0, 0, 0)
            Catch ex As Exception
            End Try
        Else
            'Try other format
            parts = szDate.Split("-")
            If parts.Length = 3 Then
                'MM-DD-YY format
                szMonth = parts(0)
                szDay = parts(1)
                szYear = parts(2)

                Try
                    dtRet = New DateTime(CInt(szYear), CInt(szMonth), CInt(szDay), 0, 0, 0)

                Catch ex As Exception
                End Try
            End If
        End If

        Return dtRet
    End Function

    ''' <summary>
    ''' Same rules as StringToInt but returns a Long; Nothing, empty or non-numeric text gives 0.
    ''' </summary>
    Private Shared Function StringToLong(szTemp As String) As Long
        Dim lRet As Long = 0

        If Not szTemp Is Nothing Then
            If szTemp.Length > 0 Then
                Try
                    lRet = CLng(szTemp)
                Catch ex As Exception
                    lRet = 0
                End Try
            End If
        End If

        Return lRet
    End Function

#Region "Bacic File Acess Commands"
    ''' <summary>
    ''' Any exception is reported as "does not exist".
    ''' </summary>
    Private Function DirectoryExists(szDir As String) As Boolean
        Dim bExists As Boolean = False
        Try
            bExists = Directory.Exists(szDir)
        Catch ex As Exception
            bExists = False
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Returns True when the folder already exists or was created, and False when either check or
    ''' creation threw.
    ''' </summary>
    Private Function CreateFolder(szFolder As String) As Boolean
        Dim bExists As Boolean = False
        Dim bError As Boolean = False

        Try
            bExists = Directory.Exists(szFolder)
        Catch ex As Exception
            bError = True
        End Try

        If Not bExists Then
            Try
                Directory.CreateDirectory(szFolder)
            Catch ex As Exception
                bError = True
            End Try
        End If

        Return Not bError
    End Function

    ''' <summary>
    ''' Makes up to five attempts. Each one deletes an existing file and opens a new writer that
    ''' overwrites it, with a 300 ms pause after each failure. On success the name used is written
    ''' back through ByRef; after five failures it returns Nothing.
    ''' </summary>
    Private Function OpenStreamWriter(ByRef szFileName As String, objEncoding As System.Text.Encoding) As StreamWriter
        Dim objRet As StreamWriter = Nothing
        Dim szNewName As String = String.Empty

        For iCnt As Integer = 1 To 5
            If iCnt = 1 Then
                szNewName = szFileName
            Else
                Dim iIndex As Integer = -1
                If iIndex <> -1 Then
                    szNewName = Mid(szFileName, 1, iIndex)
                    szNewName = szNewName + "(" + iCnt.ToString + ")"
                    szNewName = szNewName + System.IO.Path.GetExtension(szFileName)
                Else : szNewName = szFileName
                End If
            End If

            Me.DeleteFile(szNewName)

            Try
                objRet = New StreamWriter(szNewName, False, objEncoding)
            Catch ex As Exception
                objRet = Nothing
            End Try

            If Not objRet Is Nothing Then
                szFileName = szNewName
                Exit For
            Else : Threading.Thread.Sleep(300)
            End If
        Next

        Return objRet
    End Function

    ''' <summary>
    ''' Nothing or a missing file counts as success. An existing file gets five attempts with a 300
    ''' ms pause after each failure, so False means it stayed locked for about 1.5 seconds.
    ''' </summary>
    Private Function DeleteFile(szFileName As String) As Boolean
        Dim bRet As Boolean = False
        If Not szFileName Is Nothing Then
            If FileExists(szFileName) Then
                For iCnt As Integer = 1 To 5
                    Try
                        File.Delete(szFileName)
                        bRet = True
                    Catch ex As Exception
                        bRet = False
                    End Try
                    If bRet Then Exit For
                    Threading.Thread.Sleep(300)
                Next
            Else
                bRet = True
            End If
        Else
            bRet = True
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Writes one replayable record of a request. An empty szFileName creates a new file under
    ''' FailedHttp. A given name rewrites that file, which is how ResendFailedRequest updates the
    ''' retry count.
    ''' </summary>
    Public Sub SaveFailedRequest(objResult As cWebRequestResult, szFileName As String, iTrys As Integer)
        Dim szFolder As String = m_szAppPath + "FailedHttp"

        'Check for root folder
        If Not DirectoryExists(szFolder) Then
            CreateFolder(szFolder)
        End If

        'Check for error folder
        If Not DirectoryExists(szFolder + "\CantSend") Then
            ' CantSend is where ResendFailedRequest moves records that have failed too often.
            CreateFolder(szFolder + "\CantSend")
        End If

        If szFileName.Length = 0 Then
            ' The name is built from the year, the two-digit month, the two-digit day, a GUID and
            ' ".txt". The GUID keeps names unique among records written on the same day.
            szFileName = szFolder + "\" & DateTime.Now.Year & DateTime.Now.Month.ToString.PadLeft(2, "0"c) + DateTime.Now.Day.ToString.PadLeft(2, "0"c) + Guid.NewGuid.ToString + ".txt"
        End If

        Dim objSt As StreamWriter = Me.OpenStreamWriter(szFileName, Text.Encoding.UTF8)
        If Not objSt Is Nothing Then
            ' Each line is a key, Chr(3), then the value; HEADER lines carry the name and the
            ' value as two separate fields. ResendFailedRequest splits on the same character.
            objSt.WriteLine("URL" + Chr(3) + objResult.m_szURLUsed)
            If Not objResult.m_objHeaders Is Nothing Then
                For Each objHeader As cHeaderInfo.cHeaderInfoRec In objResult.m_objHeaders.m_arrHeaders
                    objSt.WriteLine("HEADER" + Chr(3) + objHeader.HeaderName + Chr(3) + objHeader.HeaderValue)
                Next
            End If
            objSt.WriteLine("TRYS" + Chr(3) + iTrys.ToString)
            objSt.WriteLine("CONTENTTYPE" + Chr(3) + objResult.m_szContentTypeUsed)
            objSt.WriteLine("METHOD" + Chr(3) + objResult.m_szMethodUsed)
            objSt.WriteLine("ACCEPT" + Chr(3) + objResult.m_szAccecptUsed)
            ' The body is written last with no key, so the reader treats any line whose first
            ' field is not a known key as body text.
            objSt.WriteLine(objResult.m_szDataToPostUsed)

            ' Closing flushes the writer; until then the record may be incomplete on disk.
            Me.CloseStreamWriter(objSt)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when Close threw, for example on a failed flush; errors from Dispose are
    ''' ignored.
    ''' </summary>
    Private Function CloseStreamWriter(ByRef fs As StreamWriter) As Boolean
        Dim bOk As Boolean = True

        If Not fs Is Nothing Then
            Try
                fs.Close()
            Catch ex As Exception
                bOk = False
            End Try

            Try
                fs.Dispose()
            Catch ex As Exception
            End Try

            fs = Nothing
        End If

        Return bOk
    End Function

    Private Function FileExists(szFile As String) As Boolean
        Dim bExists As Boolean = False
        Try
            bExists = File.Exists(szFile)
        Catch ex As Exception
            bExists = False
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' With a Nothing encoding, StreamReader's default UTF-8 detection is used. A missing file
    ''' returns Nothing at once; an existing one gets five attempts, 300 ms apart.
    ''' </summary>
    Private Function OpenFileStreamReader(szFileName As String, objEncoding As System.Text.Encoding) As StreamReader
        Dim objRet As StreamReader = Nothing
        Const iMaxTrys As Integer = 5

        If FileExists(szFileName) Then
            For iCnt As Integer = 1 To iMaxTrys
                Try
                    If objEncoding Is Nothing Then
                        objRet = New StreamReader(szFileName)
                    Else
                        objRet = New StreamReader(szFileName, objEncoding)
                    End If
                Catch ex As Exception
                    objRet = Nothing
                End Try
                If Not objRet Is Nothing Then Exit For
                Threading.Thread.Sleep(300)
            Next
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' Reads a record written by SaveFailedRequest, resends it, and then deletes the file, rewrites
    ''' it with the count raised by one, or moves it to CantSend. Returns the new result, or Nothing
    ''' when the file cannot be opened or nothing was sent.
    ''' </summary>
    Public Function ResendFailedRequest(szFileName As String) As cWebRequestResult
        Dim objRet As cWebRequestResult = Nothing

        Dim oFS As StreamReader = Me.OpenFileStreamReader(szFileName, Text.Encoding.UTF8)
        If Not oFS Is Nothing Then
            Dim szLine As String = ""
            Dim objFailedReq As cWebRequestResult = New cWebRequestResult
            Dim iTrys As Integer = 0
            objFailedReq.m_szDataToPostUsed = ""
            objFailedReq.m_szMethodUsed = ""

            While Not szLine Is Nothing
                szLine = oFS.ReadLine
                If Not szLine Is Nothing Then
                    If szLine.Length > 0 Then
                        ' A line with too few fields throws IndexOutOfRange on arrParts(1) or
                        ' arrParts(2); the Catch skips that line.
                        Dim arrParts() As String = szLine.Split(Chr(3))

                        Try
                            Select Case arrParts(0)
                                Case "TRYS"
                                    iTrys = Me.StringToInt(arrParts(1))
                                Case "URL"
                                    objFailedReq.m_szURLUsed = arrParts(1)

                                Case "HEADER"
                                    If objFailedReq.m_objHeaders Is Nothing Then
                                        objFailedReq.m_objHeaders = New cHeaderInfo
                                    End If
                                    objFailedReq.m_objHeaders.AddHeader(arrParts(1), arrParts(2))

                                Case "CONTENTTYPE"
                                    objFailedReq.m_szContentTypeUsed = arrParts(1)

                                Case "METHOD"
                                    objFailedReq.m_szMethodUsed = arrParts(1)

                                Case "ACCEPT"
                                    objFailedReq.m_szAccecptUsed = arrParts(1)

                                Case Else
                                    ' Body lines are joined with no separator between them.
                                    objFailedReq.m_szDataToPostUsed = objFailedReq.m_szDataToPostUsed + arrParts(0)
                            End Select
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End While

            ' The reader must be closed first, so the delete, move or rewrite below can open the
            ' same file.
            CloseStreamReader(oFS)

            'Send - Keep ALL Headers the same and just resend the failed data
            Select Case objFailedReq.m_szMethodUsed
                Case "POST"
                    objRet = DoPostRequest(objFailedReq.m_szURLUsed, objFailedReq.m_objHeaders, objFailedReq.m_szDataToPostUsed, objFailedReq.m_szContentTypeUsed, objFailedReq.m_szAccecptUsed)

                Case Else
            End Select

            ' Each call counts as one attempt, whether or not it succeeds.
            iTrys += 1

            Dim bAllOK As Boolean = False

            If Not objRet Is Nothing Then
                If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
                    ' A successful resend deletes the record and resets the count, so the move
                    ' below cannot trigger.
                    Me.DeleteFile(szFileName)
                    iTrys = 0
                    bAllOK = True
                End If
            End If

            ' A record saved with TRYS 120 that fails again reaches 121 and is moved under its own
            ' name to FailedHttp\CantSend. One saved with TRYS 5 is rewritten with TRYS 6.
            If iTrys > 120 Then
                Me.MoveFileEx(szFileName, Me.m_szAppPath + "FailedHttp\CantSend\" + Path.GetFileName(szFileName))
            Else
                If Not bAllOK Then
                    Me.SaveFailedRequest(objFailedReq, szFileName, iTrys)
                End If
            End If
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' File.Move throws when the destination exists, so each attempt deletes the destination first.
    ''' There are up to five attempts 300 ms apart, and it returns False when the source is missing.
    ''' </summary>
    Private Function MoveFileEx(SourceFileName As String, DestFileName As String) As Boolean
        Dim iCnt As Integer
        Dim bError As Boolean = False
        Dim szError As String = String.Empty

        If Not Me.FileExists(SourceFileName) Then
            bError = True
            szError = "File: " + SourceFileName + " Does Not Exist For MoveFileEx"
        Else
            For iCnt = 1 To 5
                bError = Not DeleteFile(DestFileName)
                If Not bError Then
                    Try
                        File.Move(SourceFileName, DestFileName)
                    Catch ex As Exception
                        bError = True
                        szError = ex.Message
                    End Try
                End If
                If Not bError Then Exit For
                Threading.Thread.Sleep(300)
            Next
        End If

        Return Not bError
    End Function

    ''' <summary>
    ''' Same close-then-dispose pattern as CloseMemoryStream, clearing the caller's variable.
    ''' </summary>
    Private Shared Sub CloseStreamReader(ByRef fs As StreamReader)
        If Not fs Is Nothing Then
            Try
                fs.Close()
            Catch ex As Exception
            End Try

            Try
                fs.Dispose()
            Catch ex As Exception
            End Try

            fs = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The MediaTypeHeaderValue constructor accepts only a bare media type and throws when
    ''' parameters are present. The charset is therefore removed from the string and set through
    ''' CharSet: "text/xml; charset=utf-8" becomes media type "text/xml" with CharSet "utf-8". A
    ''' value that still fails to parse leaves the body with no Content-Type.
    ''' </summary>
    Private Sub DoContentType(ByRef byteContent As ByteArrayContent, szContentType As String)
        If Not String.IsNullOrEmpty(szContentType) Then
            Dim szCharSet As String = ""

            ' The match is done in lower case, but only the exact spellings "utf-8" and "UTF-8"
            ' are removed by Replace.
            If szContentType.ToLower.Contains("; charset=utf-8") Then
                szContentType = szContentType.Replace("; charset=UTF-8", "")
                szContentType = szContentType.Replace("; charset=utf-8", "")
                szCharSet = "utf-8"
            End If

            'Occasionally thery dont include a space after the ; and so char set changes...
            If szContentType.ToLower.Contains(";charset=utf-8") Then
                szContentType = szContentType.Replace(";charset=UTF-8", "")
                szContentType = szContentType.Replace(";charset=utf-8", "")
                szCharSet = "utf-8"
            End If

            Try
                byteContent.Headers.ContentType = New MediaTypeHeaderValue(szContentType)

                If szCharSet.Length > 0 Then
                    Try
                        byteContent.Headers.ContentType.CharSet = szCharSet
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Records every input in objRet so that SaveFailedRequest can replay the call later. A Nothing
    ''' body is sent as an empty one.
    ''' </summary>
    Public Function DoPostRequest(sURL As String, objHeaderInfo As cHeaderInfo, szDataToPost As String, szContentType As String, szAccept As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        Dim dataBytes As Byte() = New Byte() {}
        objRet.m_szError = String.Empty
        objRet.m_szData = String.Empty
        objRet.m_objHeaders = objHeaderInfo
        objRet.m_szMethodUsed = "POST"
        objRet.m_szURLUsed = sURL
        objRet.m_szDataToPostUsed = szDataToPost
        objRet.m_szContentTypeUsed = szContentType
        objRet.m_szAccecptUsed = szAccept

        If Not szDataToPost Is Nothing Then
            dataBytes = Encoding.UTF8.GetBytes(szDataToPost)
        End If

        Dim dtStart As DateTime = DateTime.Now

        Me.InitWebRequest(sURL, szAccept, szContentType, objHeaderInfo, dataBytes, "POST", objRet)
        Dim byteStream As ByteArrayContent = New ByteArrayContent(dataBytes)
        DoContentType(byteStream, szContentType)
        ' A new token is made for every request. AbortRequests cancels through the client's
        ' CancelPendingRequests instead.
        m_objCancelToken = New CancellationTokenSource

        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.PostAsync(sURL, byteStream, m_objCancelToken.Token)
        If Not objTask.IsCanceled Then
            Try
                ' Wait blocks the calling thread. Name-resolution failures, timeouts and
                ' cancellation all surface as exceptions thrown from Wait, and their message
                ' becomes m_szError.
                objTask.Wait()
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Request Canceled"
        End If

        ' m_eErrorCode starts at eNoError, the enum's zero value, and is still there only when
        ' Wait completed.
        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            Dim resp As HttpResponseMessage = objTask.Result

            objRet.m_dSeconds = GetDuration(dtStart)
            ' HTTP error statuses are marked inside HandleResponseStream, not here.
            HandleResponseStream(resp, objRet)
        End If

        ' Runs on every path, so flags such as m_bTimeOut and m_bConnectError are set from
        ' whatever message was recorded.
        SetErrorVars(objRet)
        CloseWebRequest()

        Return objRet
    End Function

    ''' <summary>
    ''' Reduces an HTML error page in m_szError to the text inside its body tags. CR and LF are
    ''' removed first so the tags can be found on one line.
    ''' </summary>
    Private Sub DecodeXMLError(ByRef objRet As cWebRequestResult)
        If Not objRet.m_szError Is Nothing Then
            If objRet.m_szError.Length > 0 Then
                'Find 
                '<body>DATA</body>
                '<p xmlns="">My error text</p>
                Dim szBody As String = "<body>"
                Dim szEndbody As String = "</body>"
                Dim szTemp As String = objRet.m_szError
                szTemp = szTemp.Replace(vbLf, "")
                szTemp = szTemp.Replace(vbCr, "")

                Dim iCheck As Integer = szTemp.ToLower.IndexOf(szBody)
                If iCheck > -1 Then
                    ' IndexOf is 0-based and "<body>" is 6 characters, so Mid from iCheck + 7
                    ' starts just after the tag. "<html><body>Not here</body></html>" therefore
                    ' becomes "Not here".
                    Dim szAfterBody As String = Mid(szTemp, iCheck + szBody.Length + 1)
                    iCheck = szAfterBody.ToLower.IndexOf(szEndbody)
                    szTemp = Mid(szAfterBody, 1, iCheck)
                End If

                ' When no <body> tag is found, the code looks for a <p xmlns=""> element instead;
                ' with neither present, m_szError is left unchanged.
                If iCheck = -1 Then
                    Dim szAfterBody As String = szTemp
                    iCheck = szAfterBody.ToLower.IndexOf("<p xmlns=""""" + ">")
                    If iCheck > -1 Then
                        Dim szP_AfterBody As String = Mid(szAfterBody, iCheck)
                        iCheck = szP_AfterBody.ToLower.IndexOf("</p>")
                        objRet.m_szError = Mid(szP_AfterBody, 1, iCheck - 1)
                    End If
                Else
                    objRet.m_szError = szTemp
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ASCII decoding turns every byte above 127 into "?".
    ''' </summary>
    Public Function ConvertByteArrayToString(arrBytes As Array) As String
        If Not arrBytes Is Nothing Then
            Return New ASCIIEncoding().GetString(arrBytes, 0, arrBytes.Length)
        End If

        Return String.Empty
    End Function

    Public Function ConvertByteArrayToString_UTF8(arrBytes As Array) As String
        If Not arrBytes Is Nothing Then
            Return New UTF8Encoding().GetString(arrBytes, 0, arrBytes.Length)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Same flow as DoPostRequest, but with PUT. The body is encoded without a null check, so
    ''' szDataToPost must not be Nothing.
    ''' </summary>
    Public Function DoPUTRequest(sURL As String, objHeaderInfo As cHeaderInfo, szDataToPost As String, szContentType As String, szAccept As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(szDataToPost)
        Dim dtStart As DateTime = DateTime.Now
        objRet.m_szData = String.Empty
        objRet.m_szError = String.Empty
        objRet.m_objHeaders = objHeaderInfo
        objRet.m_szMethodUsed = "PUT"
        objRet.m_szURLUsed = sURL
        objRet.m_szDataToPostUsed = szDataToPost
        objRet.m_szContentTypeUsed = szContentType
        objRet.m_szAccecptUsed = szAccept

        InitWebRequest(sURL, szAccept, szContentType, objHeaderInfo, dataBytes, "PUT", objRet)
        Dim byteStream As ByteArrayContent = New ByteArrayContent(dataBytes)

        Me.DoContentType(byteStream, szContentType)
        m_objCancelToken = New CancellationTokenSource
        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.PutAsync(sURL, byteStream, m_objCancelToken.Token)

        If Not objTask.IsCanceled Then
            Try
                objTask.Wait()
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Request Canceled"
        End If

        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            Dim resp As HttpResponseMessage = objTask.Result

            objRet.m_dSeconds = GetDuration(dtStart)
            HandleResponseStream(resp, objRet)
        End If

        SetErrorVars(objRet)
        CloseWebRequest()

        Return objRet
    End Function

    ''' <summary>
    ''' Same flow as DoPUTRequest, with the same rule that szDataToPost must not be Nothing.
    ''' </summary>
    Public Function DoPATCHRequest(sURL As String, objHeaderInfo As cHeaderInfo, szDataToPost As String, szContentType As String, szAccept As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(szDataToPost)
        Dim dtStart As DateTime = DateTime.Now
        objRet.m_szData = String.Empty
        objRet.m_szError = String.Empty
        objRet.m_objHeaders = objHeaderInfo
        objRet.m_szMethodUsed = "PATCH"
        objRet.m_szURLUsed = sURL
        objRet.m_szDataToPostUsed = szDataToPost
        objRet.m_szContentTypeUsed = szContentType
        objRet.m_szAccecptUsed = szAccept

        InitWebRequest(sURL, szAccept, szContentType, objHeaderInfo, dataBytes, "PATCH", objRet)
        Dim byteStream As ByteArrayContent = New ByteArrayContent(dataBytes)

        Me.DoContentType(byteStream, szContentType)
        m_objCancelToken = New CancellationTokenSource
        ' Sent as an explicit HttpRequestMessage with method PATCH; the client's default headers
        ' still apply to it.
        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.SendAsync(New HttpRequestMessage(New HttpMethod("PATCH"), sURL) With {.Content = byteStream}, m_objCancelToken.Token)
        If Not objTask.IsCanceled Then
            Try
                objTask.Wait()
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Request Canceled"
        End If

        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            Dim resp As HttpResponseMessage = objTask.Result

            objRet.m_dSeconds = GetDuration(dtStart)
            HandleResponseStream(resp, objRet)
        End If

        SetErrorVars(objRet)
        CloseWebRequest()

        Return objRet
    End Function

#Region "Get Properties"

    ''' <summary>
    ''' Lower bound that the TimeOutSeconds getter enforces.
    ''' </summary>
    Public Property MinTimeout As Integer
        Get
            Return m_iMinTimeOut
        End Get
        Set(value As Integer)
            m_iMinTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Reads never fall below MinTimeout: storing 5 while the minimum is 10 reads back as 10, and
    ''' 30 reads back as 30. With a positive minimum, SetTimeOut's "&gt; 0" test always passes.
    ''' </summary>
    Public Property TimeOutSeconds As Integer
        Get
            If Me.m_iTimeoutSeconds < Me.MinTimeout Then
                Return Me.MinTimeout
            End If
            Return Me.m_iTimeoutSeconds
        End Get
        Set(value As Integer)
            Me.m_iTimeoutSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' An explicit value wins. Otherwise a fixed product prefix plus the version string is used, or
    ''' empty when there is no version. Setting "" switches the fallback off, and SetTimeOut then
    ''' sends no User-Agent.
    ''' </summary>
    Public Property UserAgent As String
        Get
            If m_szUserAgent Is Nothing Then
                If Not m_szVersionString Is Nothing Then
                    If m_szVersionString.Length > 0 Then
                        Return "PosLink " + m_szVersionString
                    End If
                End If
                Return String.Empty
            End If
            Return m_szUserAgent
        End Get
        Set(value As String)
            m_szUserAgent = value
        End Set
    End Property
#End Region

#Region "TimeOuts"
    Private Sub SetTimeOut(ByRef objReq As HttpClient)
        If Not objReq Is Nothing Then
            If Me.TimeOutSeconds > 0 Then
                'timeout property is a TimeSpan structure
                Try
                    ' TimeSpan(0, 0, s) is s seconds, so 30 gives a 30-second limit. When it runs
                    ' out, Wait throws and the request ends with an error.
                    objReq.Timeout = New TimeSpan(0, 0, Me.TimeOutSeconds)
                Catch ex As Exception
                End Try
            End If

            If Me.UserAgent.Length > 0 Then
                Try
                    ' ParseAdd throws on a malformed value; the header is then left out.
                    objReq.DefaultRequestHeaders.UserAgent.ParseAdd(Me.UserAgent)
                Catch ex As Exception
                End Try
            End If

            ' Non-empty parts are joined with ":". CompanyCode "AB", an empty Location and
            ' Terminal 3 give "AB:3". A Terminal of 0 or less is left out, and with no parts at
            ' all no header is sent.
            Dim szPosDetails As String = String.Empty
            If Me.CompanyCode.Length > 0 Then
                If szPosDetails.Length > 0 Then
                    szPosDetails += ":"
                End If
                szPosDetails += Me.CompanyCode
            End If

            If Me.Location.Length > 0 Then
                If szPosDetails.Length > 0 Then
                    szPosDetails += ":"
                End If
                szPosDetails += Me.Location
            End If

            If Me.Terminal > 0 Then
                If szPosDetails.Length > 0 Then
                    szPosDetails += ":"
                End If
                szPosDetails &= Me.Terminal
            End If

            If szPosDetails.Length > 0 Then
                Try
                    objReq.DefaultRequestHeaders.Add("X-Pos-Details", szPosDetails)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Copies the response stream into szFileName in 4 KB chunks. When iNeedBytes is positive, it
    ''' also checks that exactly that many bytes arrived.
    ''' </summary>
    Private Sub StreamToFile(respStream As Stream, iNeedBytes As Integer, szFileName As String, ByRef objRet As cWebRequestResult)
        If Not respStream Is Nothing Then
            'Code to copy stream to file
            Dim arr(4095) As Byte
            Dim iAmtNow As Integer = 1
            Dim iTot As Integer = 0
            Dim fs As FileStream

            Try
                fs = New FileStream(szFileName, FileMode.Create)
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
                fs = Nothing
            End Try

            If Not fs Is Nothing Then
                ' The loop ends when a read returns 0 (end of stream), a read fails (-1), a write
                ' fails, or iNeedBytes has been reached. A 10000-byte body is read as 4096 + 4096
                ' + 1808.
                While iAmtNow > 0
                    Try
                        iAmtNow = respStream.Read(arr, 0, arr.Length)
                    Catch ex As Exception
                        objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                        objRet.m_szError = ex.Message
                        iAmtNow = -1
                    End Try

                    If iAmtNow > 0 Then
                        Try
                            fs.Write(arr, 0, iAmtNow)
                            iTot += iAmtNow
                        Catch ex As Exception
                            Exit While
                        End Try
                    End If

                    If iNeedBytes > 0 Then
                        If iTot >= iNeedBytes Then
                            Exit While
                        End If
                    End If
                End While

                fs.Close()
            End If

            ' The length check runs only when a length was known. An earlier error message is kept
            ' in preference to the generic one.
            If iNeedBytes > 0 Then
                If iTot <> iNeedBytes Then
                    objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                    If objRet.m_szError.Length = 0 Then
                        objRet.m_szError = "Failed To Download File"
                    End If
                End If
            End If

            If Not fs Is Nothing Then
                fs.Dispose()
                fs = Nothing
            End If

            ' An HTML error page stored in m_szError is reduced to its body text.
            Me.DecodeXMLError(objRet)
        End If
    End Sub

    ''' <summary>
    ''' Downloads szFileOnServer into szLocalPath under szToLocalFile, or under the server name when
    ''' that is empty. An existing local file is deleted first, and any error leaves no local file
    ''' behind.
    ''' </summary>
    Public Function GetFile(szURL As String, szFileOnServer As String, szLocalPath As String, lblText As Windows.Forms.Label, szToLocalFile As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        objRet.m_szError = String.Empty
        objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError

        'If a local file name is provided then rename the download to that
        If szToLocalFile = String.Empty Then
            'No new localname provided so use the existing name of the file on the server
            szToLocalFile = szFileOnServer
        End If

        ' Compares the last character. szLocalPath must not be empty, because Mid with a start of
        ' 0 throws.
        If Mid(szLocalPath, szLocalPath.Length, 1) <> "\" Then
            szLocalPath += "\"
        End If

        'Start by deleting the local file
        Dim bWasDeleted As Boolean = DeleteFile(szLocalPath + szToLocalFile)

        If bWasDeleted Then
            Dim stream As Stream = Nothing
            Dim iCnt As Integer
            Dim lLength As Long = 0

            Dim objProxy As WebProxy = Nothing

            ' Guarantees exactly one "/" between the base URL and the file name when the base
            ' lacks one.
            If Not szURL.EndsWith("/") Then szURL += "/"

            Dim objResp As HttpResponseMessage = Nothing

            ' Up to five attempts. Any HTTP response, including an error status, ends the loop.
            ' Only when no response arrives (exception or cancel) is the client closed, and the
            ' next attempt follows 500 ms later.
            For iCnt = 1 To 5 'Want to try 5 times to reach the file on the server
                Me.InitWebRequest(szURL + szFileOnServer, String.Empty, String.Empty, Nothing, Nothing, "GET", objRet)

                If Not m_objWebRequest Is Nothing Then
                    If Not objProxy Is Nothing Then
                        m_objClientHandler.Proxy = objProxy
                    End If

                    m_objCancelToken = New CancellationTokenSource
                    Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.GetAsync(szURL + szFileOnServer, m_objCancelToken.Token)
                    If Not objTask.IsCanceled Then
                        Try
                            objTask.Wait()
                        Catch ex As Exception
                            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                            objRet.m_szError = ex.Message
                        End Try
                    Else
                        objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                        objRet.m_szError = "Request Canceled"
                    End If

                    If objTask.Status = Tasks.TaskStatus.RanToCompletion Then
                        objResp = objTask.Result
                    End If

                    If Not objResp Is Nothing Then
                        ' Clears the error left by earlier failed attempts before the status of
                        ' this response is judged.
                        objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError
                        objRet.m_szError = String.Empty
                        If Not objResp.IsSuccessStatusCode Then objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError : objRet.m_szError = objResp.ReasonPhrase
                        stream = objResp.Content.ReadAsStreamAsync().Result

                        Try
                            ' A missing Content-Length makes .Value throw, which gives 0 and skips
                            ' the length check in StreamToFile.
                            lLength = objResp.Content.Headers.ContentLength.Value
                        Catch ex As Exception
                            lLength = 0
                        End Try

                        Exit For
                    Else
                        CloseWebRequest()
                        Threading.Thread.Sleep(500)
                    End If
                End If
            Next

            If Not stream Is Nothing Then
                Me.StreamToFile(stream, lLength, szLocalPath + szToLocalFile, objRet)

                CloseDataStream(stream)
                CloseChannels(objResp)
            End If

            If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError Then
                ' Removes a partial file, or one holding an error page.
                DeleteFile(szLocalPath + szToLocalFile)
            End If

            CloseWebRequest()

            Return objRet
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Cannot Delete File: " + szLocalPath + szToLocalFile

            Return objRet
        End If
    End Function

#Region "Progress Bar"
    ''' <summary>
    ''' Off the UI thread it calls itself again through Invoke, which blocks the caller until the
    ''' control has been updated. A value of 0 resets the range to 0..100 and shows the bar.
    ''' </summary>
    Private Sub UpdateProgressBar(objControl As Windows.Forms.ProgressBar, iVal As Integer)
        If Not objControl Is Nothing Then
            If objControl.InvokeRequired Then
                Dim objDelegate As DelegateUpdateProgressBar = AddressOf UpdateProgressBar
                Try
                    objControl.Invoke(objDelegate, objControl, iVal)
                Catch ex As Exception
                End Try
            Else
                If iVal = 0 Then
                    objControl.Maximum = 100
                    objControl.Minimum = 0
                    objControl.Visible = True
                End If
                objControl.Value = iVal
                objControl.Update()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Copies the status code and reads the whole body into m_arrBytes. It then decodes the body
    ''' into m_szData on success, or into m_szError on an error status.
    ''' </summary>
    Private Sub HandleResponseStream(ByRef resp As HttpResponseMessage, ByRef objRet As cWebRequestResult)
        If Not resp Is Nothing Then
            objRet.m_iStatusCode = resp.StatusCode
        End If

        If Not resp Is Nothing Then
            Dim bIsUTF8 As Boolean = False
            objRet.m_iStatusCode = resp.StatusCode

            UpdateProgressBar(Me.ProgressBar, 0)

            If Not resp.IsSuccessStatusCode Then
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = resp.ReasonPhrase
            End If

            ' The body is read only when a Content-Type header exists. Without one, m_arrBytes
            ' stays Nothing and m_szData stays empty.
            If Not resp.Content.Headers.ContentType Is Nothing Then
                If Not resp.Content.Headers.ContentType.CharSet Is Nothing Then
                    ' UTF-8 is used when the charset mentions utf-8; every other charset, and a
                    ' missing one, is decoded as ASCII.
                    If resp.Content.Headers.ContentType.CharSet.ToLower.IndexOf("utf-8") > -1 Then
                        bIsUTF8 = True
                    End If
                End If

                Dim objStream As Stream = resp.Content.ReadAsStreamAsync().Result
                If Not objStream Is Nothing Then
                    ' The total length is used only to compute the progress percentage.
                    Dim lTotalLen As Long = resp.Content.Headers.ContentLength.Value

                    Dim bytes(6143) As Byte 'Set up a 6K buffer
                    Dim iReadBytes As Integer = 0

                    Try
                        iReadBytes = objStream.Read(bytes, 0, bytes.Length)
                    Catch ex As Exception
                        iReadBytes = 0
                        objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                        objRet.m_szError = ex.Message
                    End Try

                    Dim lTotalRead As Long
                    While iReadBytes > 0
                        lTotalRead += iReadBytes
                        ' For a 12288-byte body the first 6144-byte read reports 50 and the second
                        ' reports 100.
                        UpdateProgressBar(Me.ProgressBar, (lTotalRead / lTotalLen) * 100)

                        ' Appends only the bytes filled by this read, not the whole 6 KB buffer.
                        AddToArray(bytes, objRet.m_arrBytes, iReadBytes)

                        Try
                            iReadBytes = objStream.Read(bytes, 0, bytes.Length)
                        Catch ex As Exception
                            iReadBytes = 0
                            ' A read failure mid-stream discards everything collected so far and
                            ' is an error.
                            objRet.m_arrBytes = Nothing
                            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                            objRet.m_szError = ex.Message
                        End Try
                    End While

                    ' On an error status the body replaces m_szError. Success, or an error with no
                    ' body, goes to m_szData; decoding Nothing gives an empty string.
                    If Not resp.IsSuccessStatusCode AndAlso Not objRet.m_arrBytes Is Nothing Then
                        If bIsUTF8 Then
                            objRet.m_szError = Me.ConvertByteArrayToString_UTF8(objRet.m_arrBytes)
                        Else : objRet.m_szError = Me.ConvertByteArrayToString(objRet.m_arrBytes)
                        End If
                    Else
                        If bIsUTF8 Then
                            objRet.m_szData = Me.ConvertByteArrayToString_UTF8(objRet.m_arrBytes)
                        Else : objRet.m_szData = Me.ConvertByteArrayToString(objRet.m_arrBytes)
                        End If
                    End If
                End If

                CloseDataStream(objStream)
            End If
        End If
    End Sub

    Private Sub SetErrorVars(ByRef objRet As cWebRequestResult)
        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError Then
            If objRet.m_szError.IndexOf("Unable to connect to the remote server") > -1 Then
                objRet.m_bConnectError = True
            End If

            If objRet.m_szError.ToLower.IndexOf("the remote name could not be resolved") > -1 Then
                objRet.m_bConnectError = True
            End If

            If objRet.m_szError.IndexOf("The underlying connection was closed: An unexpected error occurred on a send") > -1 Then
                objRet.m_bTLSError = True
                cHttpsCerts.HandleTLS()
            End If

            If objRet.m_szError.ToLower.IndexOf("a connection that was expected to be kept alive was closed by the server") > -1 Then
                objRet.m_bServerBreakConnection = True
            End If

            If objRet.m_szError.IndexOf("The underlying connection was closed: An unexpected error occurred on a send. Unable to read data from the transport connection: An existing connection was forcibly closed by the remote host") > -1 Then
                objRet.m_bTLSError = True
                cHttpsCerts.HandleTLS()
            End If

            If objRet.m_szError.IndexOf("The underlying connection was closed: An unexpected error occurred on a send. Authentication failed because the remote party has closed the transport stream") > -1 Then
                objRet.m_bTLSError = True
                cHttpsCerts.HandleTLS()
            End If

            If objRet.m_szError.IndexOf("The underlying connection was closed: An unexpected error occurred on a receive. The client and server cannot communicate, because they do not possess a common algorithm") > -1 Then
                objRet.m_bTLSError = True
                cHttpsCerts.HandleTLS()
            End If

            If objRet.m_szError.IndexOf("The operation has timed out") > -1 Then
                objRet.m_bTimeOut = True
            End If

            If objRet.m_szError.IndexOf("Could not establish trust relationship for the SSL/TLS secure channel") > -1 Then
                objRet.m_bSSLError = True
                cHttpsCerts.HandleCert()
            End If

            ' Catches the reason phrase recorded for HTTP status 415.
            If objRet.m_szError.IndexOf("Unsupported Media Type") > -1 Then
                objRet.m_bUnsupportedContentType = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies response headers in key order into m_objResponseHeaders. Exit For stops at
    ''' Content-Type, so headers after it are not copied. From "text/xml;charset=utf-8" it stores
    ''' "utf-8"; both "Content-Type" and "charset" are matched case-sensitively.
    ''' </summary>
    Private Sub HandleResponseHeaders(resp As HttpWebResponse, ByRef objRet As cWebRequestResult)
        objRet.m_szResponseContent = String.Empty

        If Not resp Is Nothing Then
            If Not resp.Headers Is Nothing Then
                For Each szKey As String In resp.Headers.Keys
                    If objRet.m_objResponseHeaders Is Nothing Then objRet.m_objResponseHeaders = New cHeaderInfo
                    Dim szVal As String = resp.Headers.Item(szKey)
                    objRet.m_objResponseHeaders.AddHeader(szKey, szVal)

                    Select Case szKey
                        Case "Content-Type"
                            ' Content-Type: text/xml;charset=utf-8
                            Dim szParts() As String = szVal.Split(";")
                            If Not szParts Is Nothing Then
                                For Each szVal2 As String In szParts
                                    Dim szP2() As String = Trim(szVal2).Split("=")
                                    If Not szP2 Is Nothing Then
                                        If szP2.Length = 2 Then
                                            Select Case szP2(0)
                                                Case "charset"
                                                    objRet.m_szResponseContent = szP2(1)
                                            End Select
                                        End If
                                    End If
                                Next
                            End If
                            Exit For
                    End Select

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as DoPostRequest, with no body; the inputs are recorded in objRet as well.
    ''' </summary>
    Public Function DoGETRequest(sURL As String, objHeaderInfo As cHeaderInfo, szContent As String, szAccept As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        Dim resp As HttpResponseMessage = Nothing
        Dim dtStart As DateTime = DateTime.Now
        objRet.m_szError = String.Empty
        objRet.m_szData = String.Empty
        objRet.m_objHeaders = objHeaderInfo
        objRet.m_szMethodUsed = "GET"
        objRet.m_szURLUsed = sURL
        objRet.m_szDataToPostUsed = String.Empty
        objRet.m_szContentTypeUsed = szContent
        objRet.m_szAccecptUsed = szAccept

        Me.InitWebRequest(sURL, szAccept, szContent, objHeaderInfo, Nothing, "GET", objRet)
        m_objCancelToken = New CancellationTokenSource

        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.GetAsync(sURL, m_objCancelToken.Token)
        If Not objTask.IsCanceled Then
            Try
                objTask.Wait()
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Request Canceled"
        End If

        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            resp = objTask.Result
            objRet.m_dSeconds = GetDuration(dtStart)
            HandleResponseStream(resp, objRet)
        End If

        SetErrorVars(objRet)
        CloseWebRequest()

        Return objRet
    End Function

    ''' <summary>
    ''' Same flow as DoGETRequest, with the DELETE method.
    ''' </summary>
    Public Function DoDELETERequest(sURL As String, objHeaderInfo As cHeaderInfo, szContent As String, szAccept As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        Dim resp As HttpResponseMessage = Nothing
        Dim dtStart As DateTime = DateTime.Now
        objRet.m_szError = String.Empty
        objRet.m_szData = String.Empty
        objRet.m_objHeaders = objHeaderInfo
        objRet.m_szMethodUsed = "DELETE"
        objRet.m_szURLUsed = sURL
        objRet.m_szDataToPostUsed = String.Empty
        objRet.m_szContentTypeUsed = szContent
        objRet.m_szAccecptUsed = szAccept

        Me.InitWebRequest(sURL, szAccept, szContent, objHeaderInfo, Nothing, "DELETE", objRet)
        m_objCancelToken = New CancellationTokenSource

        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.DeleteAsync(sURL, m_objCancelToken.Token)
        If Not objTask.IsCanceled Then
            Try
                objTask.Wait()
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Request Canceled"
        End If

        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            resp = objTask.Result
            objRet.m_dSeconds = GetDuration(dtStart)
            HandleResponseStream(resp, objRet)
        End If

        SetErrorVars(objRet)
        CloseWebRequest()

        Return objRet
    End Function

    ''' <summary>
    ''' Rounds to two decimals, so 1.23456 seconds becomes 1.23.
    ''' </summary>
    Private Function GetDuration(dttStartTime As DateTime) As Double
        Return Math.Round((DateTime.Now - dttStartTime).TotalSeconds, 2)
    End Function

    ''' <summary>
    ''' Decodes the bytes from a GET into a Bitmap. If decoding fails, m_objImage is Nothing while
    ''' m_bError stays False, so callers must check the image itself.
    ''' </summary>
    Public Function GetImage(sURL As String) As cGetImageResult
        Dim objRet As New cGetImageResult
        Dim objResults As cWebRequestResult = Me.DoGETRequest(sURL, Nothing, String.Empty, String.Empty)

        If objResults.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError Then
            objRet.m_bError = True
            objRet.m_bTimeOut = objResults.m_bTimeOut
            objRet.m_szError = objResults.m_szError
        Else
            If Not objResults.m_arrBytes Is Nothing Then
                Dim ms As MemoryStream = Nothing

                Try
                    ms = New MemoryStream
                    ms.Write(objResults.m_arrBytes, 0, objResults.m_arrBytes.Length)
                    ms.Position = 0
                Catch ex As Exception
                    ms = Nothing
                End Try

                If Not ms Is Nothing Then
                    Try
                        objRet.m_objImage = New Bitmap(ms)
                    Catch ex As Exception
                        objRet.m_objImage = Nothing
                    End Try
                Else
                    objRet.m_objImage = Nothing
                End If

                ' A Bitmap needs its stream open for as long as it lives.
                If objRet.m_objImage Is Nothing Then CloseMemoryStream(ms)
            Else
                objRet.m_bError = True
                objRet.m_szError = "No Data"
            End If
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' Cancels whatever the current client is sending. The request method blocked in Wait then
    ''' throws and returns an error result. Does nothing when no client exists.
    ''' </summary>
    Public Sub AbortRequests()
        If Not m_objWebRequest Is Nothing Then
            Try
                m_objWebRequest.CancelPendingRequests()
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region "SOAPAction"
    ''' <summary>
    ''' Posts form-encoded data and parses the reply as XML into m_objXML. Unlike the other senders
    ''' it neither calls SetErrorVars nor records timing, so the classification flags stay False.
    ''' </summary>
    Public Function SendSOAPAction(szURL As String, postData As String) As cWebRequestResult
        Dim objResults As New cWebRequestResult
        objResults.m_szError = String.Empty
        objResults.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError

        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(postData)
        Me.InitWebRequest(szURL, String.Empty, "application/x-www-form-urlencoded", Nothing, dataBytes, "POST", objResults)
        Dim byteStream As ByteArrayContent = New ByteArrayContent(dataBytes)
        byteStream.Headers.ContentType = New MediaTypeHeaderValue("application/x-www-form-urlencoded")
        m_objCancelToken = New CancellationTokenSource

        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.PostAsync(szURL, byteStream, m_objCancelToken.Token)
        If Not objTask.IsCanceled Then
            Try
                objTask.Wait()
            Catch ex As Exception
                objResults.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objResults.m_szError = ex.Message
            End Try
        Else
            objResults.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objResults.m_szError = "Request Canceled"
        End If

        If objResults.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            Dim resp As HttpResponseMessage = objTask.Result

            HandleResponseStream(resp, objResults)
            objResults.m_objXML = New Xml.XmlDocument

            Try
                objResults.m_objXML.LoadXml(objResults.m_szData)
            Catch ex As Exception
                objResults.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objResults.m_szError = "(#5) XML Load Error - " + ex.Message
            End Try
        End If

        If Not objResults.m_objXML Is Nothing Then
            ' m_objXML exists only when the request succeeded, so only those replies are written
            ' to the console.
            Console.WriteLine(objResults.m_objXML.InnerXml)
        End If

        CloseWebRequest()

        Return objResults
    End Function

    ''' <summary>
    ''' Each match overwrites szRet, so with two &lt;id&gt; elements the second one's text is
    ''' returned; with none, the result is empty.
    ''' </summary>
    Public Function GetXMLValue(objDoc As XmlDocument, szNode As String) As String
        Dim szRet As String = String.Empty

        Dim objList As Xml.XmlNodeList = objDoc.GetElementsByTagName(szNode)

        If Not objList Is Nothing Then
            For iCnt As Integer = 0 To objList.Count - 1
                szRet = objList.Item(iCnt).InnerText
            Next
        End If

        Return szRet
    End Function

    ''' <summary>
    ''' Posts a SOAP envelope as UTF-8 text/xml. An error page in the reply is reduced to its BODY
    ''' text.
    ''' </summary>
    Public Function GetSoapData(sURL As String, SOAPAction As String, szDataToPost As String) As cWebRequestResult
        Dim objRet As New cWebRequestResult
        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(szDataToPost)
        Dim dtStart As DateTime = DateTime.Now
        objRet.m_szData = String.Empty
        objRet.m_szError = String.Empty

        Dim objHeaders As cHeaderInfo = Nothing

        ' The SOAPAction header is added only for a non-empty action.
        If SOAPAction.Length > 0 Then
            objHeaders = New cHeaderInfo
            objHeaders.AddHeader("SOAPAction", SOAPAction)
        End If

        Me.InitWebRequest(sURL, String.Empty, "text/xml; charset=utf-8", objHeaders, dataBytes, "POST", objRet)
        Dim byteStream As ByteArrayContent = New ByteArrayContent(dataBytes)
        DoContentType(byteStream, "text/xml; charset=utf-8")
        m_objCancelToken = New CancellationTokenSource

        Dim objTask As Tasks.Task(Of HttpResponseMessage) = m_objWebRequest.PostAsync(sURL, byteStream, m_objCancelToken.Token)

        If Not objTask.IsCanceled Then
            Try
                objTask.Wait()
            Catch ex As Exception
                objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError
            objRet.m_szError = "Request Canceled"
        End If

        If objRet.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eNoError Then
            Dim resp As HttpResponseMessage = objTask.Result

            objRet.m_dSeconds = GetDuration(dtStart)
            HandleResponseStream(resp, objRet)
        End If

        ' Overwrites the earlier value, so m_dSeconds includes reading the body and is set even
        ' when the request failed.
        objRet.m_dSeconds = GetDuration(dtStart)

        'Remove HTML Header
        If objRet.m_szError IsNot Nothing AndAlso objRet.m_szError.Length > 0 Then
            ' "<BODY>" is 6 characters, so Mid from pos + 7 starts after it.
            ' "<HTML><BODY>Bad</BODY></HTML>" gives pos 6, then "Bad</BODY></HTML>", then pos 3,
            ' then "Bad". Only the upper-case tags are matched.
            Dim pos As Integer = objRet.m_szError.IndexOf("<BODY>")
            If pos > -1 Then

                objRet.m_szError = objRet.m_szError.Replace(vbLf, "")
                objRet.m_szError = objRet.m_szError.Replace(vbCr, "")
                pos = objRet.m_szError.IndexOf("<BODY>")

                Dim szUseMe As String = Mid(objRet.m_szError, pos + 7)
                pos = szUseMe.IndexOf("</BODY>")
                objRet.m_szError = If(pos > -1, Mid(szUseMe, 1, pos), szUseMe)
            End If
        End If

        CloseWebRequest()

        Return objRet
    End Function
#End Region

    ''' <summary>
    ''' Appends lBytesToAdd bytes from arrToAdd to arrMain, creating it when it is Nothing; a length
    ''' of 0 means the whole source array. With 6144 bytes already held and 1000 to add, arrMain
    ''' grows to 7144 and the copy starts at offset 6144.
    ''' </summary>
    Private Sub AddToArray(arrToAdd() As Byte, ByRef arrMain() As Byte, lBytesToAdd As Long)
        If Not arrToAdd Is Nothing Then
            If lBytesToAdd = 0 Then
                lBytesToAdd = arrToAdd.Length
            End If

            If lBytesToAdd > 0 Then
                Dim iLen As Long

                If Not arrMain Is Nothing Then
                    iLen = arrMain.Length
                    ReDim Preserve arrMain(iLen + lBytesToAdd - 1)
                Else : ReDim arrMain(lBytesToAdd - 1)
                End If

                Array.Copy(arrToAdd, 0, arrMain, iLen, lBytesToAdd)
            End If
        End If
    End Sub

#Region "Class Definitions"

    ''' <summary>
    ''' Builds a SOAP body line by line and sends it through its own cWebRequest with a fixed URL
    ''' and action.
    ''' </summary>
    Public Class cSoapRequest
        Public Class cSoapResult
            Public m_bError As Boolean
            Public m_szError As String
            Public m_XMLDoc As XmlDocument

            Public Sub New()
            End Sub
        End Class

        Private m_arrSoapXMLLines As New ArrayList
        Private m_iTimeoutSeconds As Integer
        Private m_szURL As String
        Private m_szAppPath As String
        Private m_szVersionString As String = String.Empty
        Private m_szSOAPAction As String
        Private m_objRequest As cWebRequest

        Public Sub AddSoapXMLLine(szLine As String)
            Me.m_arrSoapXMLLines.Add(szLine)
        End Sub

        ''' <summary>
        ''' Applies the stored timeout before each call. Success requires a reply that is non-empty
        ''' and parses as XML.
        ''' </summary>
        Public Function DoSoapRequest() As cSoapResult
            Dim objRet As New cSoapResult
            Me.m_objRequest.TimeOutSeconds = Me.m_iTimeoutSeconds

            Dim objResult As cWebRequestResult

            Dim szPostData As String = String.Empty
            ' Lines are joined with no separator, so any needed whitespace must be part of each
            ' line.
            For Each szLine As String In Me.m_arrSoapXMLLines
                szPostData += szLine
            Next

            objResult = m_objRequest.GetSoapData(m_szURL, m_szSOAPAction, szPostData)

            If objResult.m_eErrorCode = cWebRequestResult.eNumErrorCodes.eError Then
                objRet.m_bError = True
                objRet.m_szError = objResult.m_szError
            Else
                If Not objResult.m_szData Is Nothing Then
                    If objResult.m_szData.Length > 0 Then
                        Try
                            Dim objXML As XmlDocument = New System.Xml.XmlDocument
                            ' The document is attached before loading, so on a parse failure
                            ' m_XMLDoc is an empty document while m_bError is True.
                            objRet.m_XMLDoc = objXML
                            objXML.LoadXml(objResult.m_szData)
                        Catch ex As Exception
                            objRet.m_bError = True
                            objRet.m_szError = "Failed To Load XML"
                        End Try
                    Else
                        objRet.m_bError = True
                        objRet.m_szError = "No Data"
                    End If
                Else
                    objRet.m_bError = True
                    objRet.m_szError = "No Data"
                End If
            End If

            Return objRet
        End Function

        ''' <summary>
        ''' The timeout is not applied here but at each DoSoapRequest call.
        ''' </summary>
        Public Sub New(szAppPath As String, iTimeOutSeconds As Integer, szURL As String, szSOAPAction As String, szVersionString As String)
            m_iTimeoutSeconds = iTimeOutSeconds
            m_szURL = szURL
            m_szAppPath = szAppPath
            m_szSOAPAction = szSOAPAction
            m_szVersionString = szVersionString
            Me.m_objRequest = New cWebRequest(m_szAppPath, m_szVersionString)
        End Sub
    End Class

    ''' <summary>
    ''' One request run on its own thread. AddThreadRequest sets the public request fields; the
    ''' worker writes m_bComplete and m_objResult.
    ''' </summary>
    Public Class cMultiWebRequest
        Public m_szURL As String
        Public m_szKey As String
        Public m_objHeaderInfo As cHeaderInfo
        Public m_szContent As String
        Public m_szAccept As String
        Public m_szPostData As String = ""
        Public m_szType As String = ""
        Public m_objResult As cWebRequestResult
        Public m_bComplete As Boolean
        Public m_objThread As Thread = Nothing
        Private m_iWebCallTimeout As Integer
        Private m_szAppPath As String = String.Empty
        Private m_szVersionString As String = String.Empty
        Private m_objWebRequest As cWebRequest
        ''' <summary>
        ''' Cancels the inner client, interrupts the thread and clears m_objThread. Afterwards
        ''' ThreadStarted is False, so an unfinished entry can be started again by DoThreadWork.
        ''' </summary>
        Public Sub Abort()
            Try
                If Not m_objWebRequest Is Nothing Then
                    m_objWebRequest.AbortRequests()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not m_objThread Is Nothing Then
                    m_objThread.Interrupt()
                End If
            Catch ex As Exception
            End Try
            m_objThread = Nothing
        End Sub
        Public ReadOnly Property ThreadStarted() As Boolean
            Get
                If m_objThread Is Nothing Then Return False
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Only the first call creates the thread; later calls just overwrite the stored settings.
        ''' </summary>
        Public Sub Start(iWebCallTimeout As Integer, szAppPath As String, szVersionString As String)
            m_iWebCallTimeout = iWebCallTimeout
            m_szAppPath = szAppPath
            m_szVersionString = szVersionString

            If m_objThread Is Nothing Then
                Me.m_objThread = New Thread(AddressOf DoWork)
                m_objThread.Start()
            End If
        End Sub
        ''' <summary>
        ''' Runs on the worker thread with its own cWebRequest. m_bComplete becomes True on success
        ''' and on exception alike, so pollers stop waiting either way.
        ''' </summary>
        Private Sub DoWork()
            Try
                m_bComplete = False
                m_objWebRequest = New cWebRequest(m_szAppPath, m_szVersionString)

                If m_iWebCallTimeout > 0 Then
                    m_objWebRequest.TimeOutSeconds = m_iWebCallTimeout
                End If

                ' Only the exact text "POST" sends a body; any other type is sent as a GET.
                Select Case m_szType
                    Case "POST"
                        m_objResult = m_objWebRequest.DoPostRequest(m_szURL, m_objHeaderInfo, m_szPostData, m_szContent, m_szAccept)

                    Case Else
                        m_objResult = m_objWebRequest.DoGETRequest(m_szURL, m_objHeaderInfo, m_szContent, m_szAccept)
                End Select

                m_bComplete = True
            Catch ex As Exception
                m_bComplete = True
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Result of GetDirections: the step list, the leg totals, and the status or error text.
    ''' </summary>
    Public Class cGetDirectionsResult
        Public Enum eNumErrorCodes
            eNoError
            eError
        End Enum
        Public m_eErrorCode As eNumErrorCodes
        Private m_szError As String
        Public m_arrDirections() As cDirectionResult
        Public m_dTotalMeters As Double
        Public m_dTotalSeconds As Double
        Private m_szStatus As String

        Public Class cDirectionResult
            Public m_szHTMLInstructions As String
            Public m_szInstructions() As String
            Public m_dMeters As Double
            Public m_szTravelMode As String
            Public m_dDurationSeconds As Double
            Public m_szManeuver As String

            Public ReadOnly Property Miles As Double
                Get
                    ' 1609 meters times 0.000621371 is 0.9998, which rounds to 1.0 mile.
                    Return Math.Round(m_dMeters * 0.000621371, 1)
                End Get
            End Property

            Public ReadOnly Property Mins As Double
                Get
                    ' 90 seconds times 0.0166667 is 1.5000, which rounds to 1.5 minutes.
                    Return Math.Round(m_dDurationSeconds * 0.0166667, 1)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Appends one step and splits its HTML instructions into plain-text pieces stored in
        ''' m_szInstructions.
        ''' </summary>
        Public Sub AddDirection(objDirection As cDirectionResult)
            Dim iLen As Integer = 0
            If m_arrDirections Is Nothing Then
                iLen = 0
            Else
                iLen = m_arrDirections.Length
            End If

            ' Both branches leave the array at iLen + 1 elements, with the new slot at index iLen.
            If iLen = 0 Then
                ReDim m_arrDirections(iLen)
            Else
                ReDim Preserve m_arrDirections(iLen)
            End If

            ' Bold tags, closing div tags and &amp; are stripped before the split.
            Dim szHTMLInstructions = objDirection.m_szHTMLInstructions

            '           szHTMLInstructions=<div style="font-size:0.9em">Make a u-turn at Western Promenade</div>
            szHTMLInstructions = szHTMLInstructions.Replace("<b>", "")
            szHTMLInstructions = szHTMLInstructions.Replace("</b>", "")
            szHTMLInstructions = szHTMLInstructions.Replace("</div>", "")
            szHTMLInstructions = szHTMLInstructions.Replace("&amp;", "&")

            'replace <div...> with /3
            Dim iCheck As Integer = szHTMLInstructions.IndexOf("<div")

            ' The first opening div tag is read up to its ">", and every identical copy of it is
            ' replaced by Chr(3). "Turn left<div style=…>Destination ahead" therefore splits into
            ' "Turn left" and "Destination ahead".
            If iCheck > -1 Then
                Dim szFoundStart As String = String.Empty
                For iCnt As Integer = iCheck To szHTMLInstructions.Length - 1
                    Dim chTemp As Char = szHTMLInstructions(iCnt)
                    szFoundStart = szFoundStart & chTemp
                    If chTemp = ">" Then Exit For
                Next

                If szFoundStart.Length > 0 Then
                    szHTMLInstructions = szHTMLInstructions.Replace(szFoundStart, Chr(3))
                End If
            End If

            ' With no div tag the array holds one element containing the whole text.
            objDirection.m_szInstructions = szHTMLInstructions.Split(Chr(3))

            m_arrDirections(iLen) = objDirection
        End Sub

        Public Property ErrorMessage As String
            Get
                If m_szError Is Nothing Then Return String.Empty
                Return m_szError
            End Get
            Set(value As String)
                m_szError = value
            End Set
        End Property

        Public Property Status As String
            Get
                If m_szStatus Is Nothing Then Return String.Empty
                Return m_szStatus
            End Get
            Set(value As String)
                m_szStatus = value
            End Set
        End Property

        Public ReadOnly Property TotalMiles As Double
            Get
                Return Math.Round(Me.m_dTotalMeters * 0.000621371, 1)
            End Get
        End Property

        Public ReadOnly Property TotalMins As Double
            Get
                Return Math.Round(Me.m_dTotalSeconds * 0.0166667, 1)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Shared result of every request method. m_eErrorCode starts at eNoError, the enum's zero
    ''' value, so only failures need to set it.
    ''' </summary>
    Public Class cWebRequestResult
        Public m_objXML As XmlDocument
        Public Enum eNumErrorCodes
            eNoError
            eError
        End Enum

        Public Enum eStatus
            eOK
            ' Custom defined
            eFileNotFound
            ''' <summary>
            ''' The explicit 3 leaves 2 unassigned, and the next member follows as 4.
            ''' </summary>
            eFailedToDeleteLocalFile = 3
            eFailedToDownLoadAllBytes
        End Enum

        Public m_eErrorCode As eNumErrorCodes
        Public m_szError As String = String.Empty
        Public m_bWebException As Boolean
        Public m_arrBytes() As Byte
        Public m_bHeadersOK As Boolean
        Public m_dSeconds As Double
        Public m_szData As String = String.Empty
        ''' <summary>
        ''' Set only when a response arrived; a transport failure leaves it at 0.
        ''' </summary>
        Public m_iStatusCode As HttpStatusCode
        Public m_bConnectError As Boolean
        Public m_szResponseContent As String = String.Empty
        Public m_bTimeOut As Boolean
        Public m_bSSLError As Boolean
        Public m_bTLSError As Boolean
        Public m_bServerBreakConnection As Boolean
        Public m_bUnsupportedContentType As Boolean

        Public m_objHeaders As cHeaderInfo
        Public m_objResponseHeaders As cHeaderInfo = Nothing

        ''' <summary>
        ''' The request as sent, which SaveFailedRequest writes out for replay.
        ''' </summary>
        Public m_szMethodUsed As String = String.Empty
        Public m_szURLUsed As String = String.Empty
        Public m_szDataToPostUsed As String = String.Empty
        Public m_szContentTypeUsed As String = String.Empty
        Public m_szAccecptUsed As String = String.Empty

        ''' <summary>
        ''' True when either the TLS flag or the SSL flag was set by SetErrorVars.
        ''' </summary>
        Public ReadOnly Property TLSorSSLError As Boolean
            Get
                If m_bTLSError Then
                    Return True
                ElseIf m_bSSLError Then
                    Return True
                End If
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result of GetImage; m_objImage is Nothing when the bytes could not be decoded.
    ''' </summary>
    Public Class cGetImageResult
        Public m_bError As Boolean
        Public m_bTimeOut As Boolean = False
        Public m_szError As String = String.Empty
        Public m_objImage As Image
        Public m_dSeconds As Double
        Public m_iStatusCode As HttpStatusCode
    End Class

    Public Class cGetOauthAccessTokenResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_szToken As String
        Public m_dtExpireDate As DateTime
        Public m_szData As String
    End Class

    ''' <summary>
    ''' One entry parsed by GetFiles from a directory listing.
    ''' </summary>
    Public Class cFileInfo
        Public m_szFileName As String
        Public m_lSize As Long
        Public m_dtDateTime As DateTime
    End Class

    ''' <summary>
    ''' m_arrFiles is Nothing when the listing held no usable entries.
    ''' </summary>
    Public Class cGetFilesResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_arrFiles() As cFileInfo
    End Class

    ''' <summary>
    ''' Ordered list of name and value pairs that keeps duplicates, used both for request headers
    ''' and for copied response headers.
    ''' </summary>
    Public Class cHeaderInfo
        Public Class cHeaderInfoRec
            Private m_szName As String
            Private m_szVal As String

            Public ReadOnly Property HeaderValue As String
                Get
                    If m_szVal Is Nothing Then Return String.Empty
                    Return m_szVal
                End Get
            End Property

            Public ReadOnly Property HeaderName As String
                Get
                    If m_szName Is Nothing Then Return String.Empty
                    Return m_szName
                End Get
            End Property

            Public Sub New(szName As String, szVal As String)
                m_szName = szName
                m_szVal = szVal
            End Sub
        End Class

        Public m_arrHeaders As New ArrayList

        Public Sub New()
        End Sub

        Public Sub ClearHeaders()
            m_arrHeaders.Clear()
        End Sub

        Public Sub AddHeader(szName As String, szVal As String)
            m_arrHeaders.Add(New cHeaderInfoRec(szName, szVal))
        End Sub

        ''' <summary>
        ''' Compares names case-insensitively and returns the first match, or Nothing.
        ''' </summary>
        Public Function GetHeader(szName As String) As cHeaderInfoRec
            If Not m_arrHeaders Is Nothing Then
                For Each objHeader As cHeaderInfoRec In m_arrHeaders
                    If objHeader.HeaderName.ToLower = szName.ToLower Then
                        Return objHeader
                    End If
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds each header to the client's default headers. One that is refused, such as a content
        ''' header like Content-Type, makes the result False, but the rest are still added.
        ''' </summary>
        Public Function InitHeaders(ByRef objReq As HttpClient) As Boolean
            Dim bOk As Boolean = True

            If Not objReq Is Nothing Then
                If m_arrHeaders.Count > 0 Then
                    For Each objHeader As cHeaderInfoRec In m_arrHeaders
                        If Not objHeader Is Nothing Then
                            Try
                                objReq.DefaultRequestHeaders.Add(objHeader.HeaderName, objHeader.HeaderValue)
                            Catch ex As Exception
                                bOk = False
                            End Try
                        End If
                    Next
                End If
            End If

            Return bOk
        End Function
    End Class

#End Region

End Class
