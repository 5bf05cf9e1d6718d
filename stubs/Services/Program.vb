' Stand-in for the services server of EcUtlHasp, and for the proxy in front of it.
' Serves the files of a folder over HTTP, directly or as a proxy (absolute URL in the
' request line); given a login, a proxy request needs it as Basic Proxy-Authorization.
' Usage: Services <folder> <port> [login password]
Module Program

    Sub Main(args As String())
        Dim strAuth As String = Nothing
        If args.Length > 3 Then
            strAuth = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(args(2) & ":" & args(3)))
        End If
        Dim objListener As New HttpListener
        objListener.Prefixes.Add("http://*:" & args(1) & "/")
        objListener.Start()
        Console.WriteLine("Serving " & args(0) & " on port " & args(1))
        Do
            Dim objCtx As HttpListenerContext = objListener.GetContext()
            Dim objReq As HttpListenerRequest = objCtx.Request
            Dim objRes As HttpListenerResponse = objCtx.Response
            Dim strFile As String = Path.Combine(args(0), Uri.UnescapeDataString(objReq.Url.AbsolutePath.TrimStart("/"c)))
            Console.WriteLine(objReq.HttpMethod & " " & objReq.RawUrl)
            If strAuth IsNot Nothing AndAlso objReq.RawUrl.StartsWith("http") AndAlso objReq.Headers("Proxy-Authorization") <> strAuth Then
                objRes.StatusCode = 407
                objRes.AddHeader("Proxy-Authenticate", "Basic realm=""Services""")
            ElseIf File.Exists(strFile) Then
                Dim bytData As Byte() = File.ReadAllBytes(strFile)
                objRes.ContentLength64 = bytData.Length
                objRes.OutputStream.Write(bytData, 0, bytData.Length)
            Else
                objRes.StatusCode = 404
            End If
            objRes.Close()
        Loop
    End Sub

End Module
