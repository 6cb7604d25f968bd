''' <summary>
''' Called by cWebRequest.SetErrorVars after a TLS or certificate failure, so that the next request
''' can get through.
''' </summary>
Public Class cHttpsCerts
    ''' <summary>
    ''' Adds TLS 1.2 to the protocols already allowed.
    ''' </summary>
    Public Shared Sub HandleTLS()
        Try
            Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Later requests accept the server's certificate.
    ''' </summary>
    Public Shared Sub HandleCert()
        Net.ServicePointManager.ServerCertificateValidationCallback = Function(objSender, objCert, objChain, eErrors) True
    End Sub
End Class
