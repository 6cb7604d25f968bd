''' <summary>
''' The library's example: Example.exe URL [BODY] sends a GET, or a POST of BODY as JSON, through
''' cWebRequest and prints the status code, the seconds taken, and the reply or the error.
''' </summary>
Public Class cExample
    Public Shared Sub Main(args() As String)
        If args.Length = 0 Then
            Console.WriteLine("Usage: mono Example.exe URL [BODY]")
            Return
        End If

        Dim objRequest As New cWebRequest(AppDomain.CurrentDomain.BaseDirectory, "1.0")
        objRequest.CompanyCode = "DEMO"
        objRequest.Terminal = 1

        Dim objResult As cWebRequest.cWebRequestResult
        If args.Length > 1 Then
            objResult = objRequest.DoPostRequest(args(0), Nothing, args(1), "application/json; charset=utf-8", "application/json")
        Else
            objResult = objRequest.DoGETRequest(args(0), Nothing, String.Empty, String.Empty)
        End If

        Console.WriteLine("Status " & CInt(objResult.m_iStatusCode) & " in " & objResult.m_dSeconds & " seconds")
        If objResult.m_eErrorCode = cWebRequest.cWebRequestResult.eNumErrorCodes.eNoError Then
            Console.WriteLine(objResult.m_szData)
        Else
            Console.WriteLine("Error: " & objResult.m_szError)
        End If
    End Sub
End Class
