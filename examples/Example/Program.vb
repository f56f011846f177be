' The host's part: "Example <request.xml>" prints the reply of ProcessRequest for the request in that file;
' "Example --process <id>" processes the queued request <id> (ProcessRequestsAsynchronous) and prints its reply.
' Settings come from the library's App.config (connection string, IsAsynchronousFWIntegration).
Module Program
    Sub Main(args As String())
        Dim service As New clsFWIntegrationService()
        If args(0) = "--process" Then
            Console.WriteLine(service.ProcessRequestsAsynchronous(CInt(args(1)), ""))
        Else
            Console.WriteLine(service.ProcessRequest(File.ReadAllText(args(0))))
        End If
    End Sub
End Module
