''' <summary>
''' Jobs 5, 6 and 7: download a file, list a server folder, fetch an image; through the stub
''' server's file server.
''' </summary>
Public Class cFileServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty served folder and
    ''' its own stub on a fresh port. Dispose stops that stub.
    ''' </summary>
    Private m_szServed As String = cTestServer.NewFolder
    Private m_objStub As New StubServer.cStubServer(0, m_szServed)
    Private m_szUrl As String

    Public Sub New()
        m_objStub.Start()
        m_szUrl = "http://127.0.0.1:" & m_objStub.Port & "/files"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objStub.Stop()
    End Sub

    <Fact>
    Public Sub GetFileDownloadsWholeOrLeavesNothing()
        ' The upper bound 20000 gives 20001 bytes. The fixed seed 7 makes the same data on every
        ' run.
        Dim arrData(20000) As Byte
        Call New Random(7).NextBytes(arrData)
        IO.File.WriteAllBytes(m_szServed & "menu.dat", arrData)
        Dim szLocal As String = cTestServer.NewFolder
        Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")

        ' The last argument names the local copy. With an empty name, as in the next call, the
        ' server's file name is kept.
        Dim objRet = objRequest.GetFile(m_szUrl, "menu.dat", szLocal, Nothing, "copy.dat")
        Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eNoError, objRet.m_eErrorCode)
        Assert.Equal(arrData, IO.File.ReadAllBytes(szLocal & "copy.dat"))

        objRet = objRequest.GetFile(m_szUrl, "menu.dat", szLocal, Nothing, String.Empty)
        Assert.Equal(arrData, IO.File.ReadAllBytes(szLocal & "menu.dat"))

        ' The stub's 404 reaches the caller as the error "Not Found", and the test expects no
        ' partial file to be left behind.
        objRet = objRequest.GetFile(m_szUrl, "gone.dat", szLocal, Nothing, String.Empty)
        Assert.Equal(cWebRequest.cWebRequestResult.eNumErrorCodes.eError, objRet.m_eErrorCode)
        Assert.Equal("Not Found", objRet.m_szError)
        Assert.False(IO.File.Exists(szLocal & "gone.dat"))
    End Sub

    <Fact>
    Public Sub GetFilesListsFilesWithSizesAndDates()
        IO.File.WriteAllText(m_szServed & "a.txt", "12345")
        IO.File.WriteAllText(m_szServed & "b.txt", "1234567")
        ' Times are whole minutes because the listing shows only h:mm tt. For example, 13:05 is
        ' listed as "1:05 PM" and must read back as the same DateTime. The "sub" folder is listed
        ' as <dir> and must not appear among the files.
        IO.File.SetLastWriteTime(m_szServed & "a.txt", New DateTime(2024, 3, 7, 13, 5, 0))
        IO.File.SetLastWriteTime(m_szServed & "b.txt", New DateTime(2024, 12, 25, 0, 30, 0))
        IO.Directory.CreateDirectory(m_szServed & "sub")

        Dim objRet = New cWebRequest(cTestServer.NewFolder, "1.0").GetFiles(m_szUrl & "/")

        Assert.False(objRet.m_bError)
        Dim arrFiles = objRet.m_arrFiles.OrderBy(Function(f) f.m_szFileName).ToArray
        Assert.Equal({"a.txt", "b.txt"}, arrFiles.Select(Function(f) f.m_szFileName))
        Assert.Equal({5L, 7L}, arrFiles.Select(Function(f) f.m_lSize))
        Assert.Equal({New DateTime(2024, 3, 7, 13, 5, 0), New DateTime(2024, 12, 25, 0, 30, 0)}, arrFiles.Select(Function(f) f.m_dtDateTime))
    End Sub

    <Fact>
    Public Sub GetImageGivesTheImageOrThe404Page()
        Using objBitmap As New Bitmap(7, 5)
            objBitmap.Save(m_szServed & "logo.png", Imaging.ImageFormat.Png)
        End Using
        Dim objRequest As New cWebRequest(cTestServer.NewFolder, "1.0")

        Dim objRet = objRequest.GetImage(m_szUrl & "/logo.png")
        Assert.False(objRet.m_bError)
        Assert.Equal(New Size(7, 5), objRet.m_objImage.Size)

        ' For a missing image the test expects the text of the stub's 404 HTML page in m_szError
        ' and no image.
        objRet = objRequest.GetImage(m_szUrl & "/none.png")
        Assert.True(objRet.m_bError)
        Assert.Contains("<h1>404 Not Found</h1>", objRet.m_szError)
        Assert.Null(objRet.m_objImage)
    End Sub
End Class
