<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An HttpListener on 127.0.0.1 for the tests' own replies: the test's function answers each
''' request, and the last request is kept, with its body, for the test to check.
''' </summary>
Public Class cTestServer
    Implements IDisposable

    Private m_objListener As New HttpListener
    Private m_objReply As Action(Of HttpListenerContext)
    Public m_szUrl As String
    Public m_iRequests As Integer
    Public m_szMethod As String
    Public m_szPath As String
    Public m_objHeaders As Specialized.NameValueCollection
    Public m_szBody As String
    Public m_objReceived As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' With no port given, a free one is chosen. A given port lets a test start the server where an
    ''' earlier request failed.
    ''' </summary>
    Public Sub New(objReply As Action(Of HttpListenerContext), Optional iPort As Integer = 0)
        If iPort = 0 Then iPort = FreePort()
        m_szUrl = "http://127.0.0.1:" & iPort & "/"
        m_objReply = objReply
        m_objListener.Prefixes.Add(m_szUrl)
        m_objListener.Start()
        ' Only one BeginGetContext is pending at a time. OnRequest starts the next one before
        ' handling the current request, so a slow reply does not hold up the next request.
        m_objListener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Private Sub OnRequest(objAsync As IAsyncResult)
        Dim objContext As HttpListenerContext
        Try
            objContext = m_objListener.EndGetContext(objAsync)
            m_objListener.BeginGetContext(AddressOf OnRequest, Nothing)
        Catch ex As Exception
            Return
        End Try
        ' These fields are overwritten by every request, so they hold only the last one.
        ' m_objReceived is set before the reply runs, so a test can see a request arrive even
        ' while the reply is held back.
        m_szMethod = objContext.Request.HttpMethod
        m_szPath = objContext.Request.RawUrl
        m_objHeaders = objContext.Request.Headers
        m_szBody = New IO.StreamReader(objContext.Request.InputStream, Text.Encoding.UTF8).ReadToEnd
        Threading.Interlocked.Increment(m_iRequests)
        m_objReceived.Set()
        m_objReply(objContext)
    End Sub

    ''' <summary>
    ''' Every reply carries Content-Length and Content-Type.
    ''' </summary>
    Public Shared Sub Reply(objContext As HttpListenerContext, iStatus As Integer, szContentType As String, szBody As String)
        Dim arrBody() As Byte = Text.Encoding.UTF8.GetBytes(szBody)
        ' Writing to a client that has already gone away throws, and that error is ignored.
        Try
            objContext.Response.StatusCode = iStatus
            objContext.Response.ContentType = szContentType
            objContext.Response.ContentLength64 = arrBody.Length
            objContext.Response.OutputStream.Write(arrBody, 0, arrBody.Length)
            objContext.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Binds port 0, reads the port the system assigned, and releases it so the caller can bind it
    ''' next.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim objPort As New Sockets.TcpListener(IPAddress.Loopback, 0)
        objPort.Start()
        FreePort = DirectCast(objPort.LocalEndpoint, IPEndPoint).Port
        objPort.Stop()
    End Function

    ''' <summary>
    ''' A new empty folder, its path ending in a separator.
    ''' </summary>
    Public Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no dashes. The trailing separator lets callers
        ' append file names directly, as in m_szServed & "menu.dat".
        NewFolder = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(NewFolder)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objListener.Close()
    End Sub
End Class
