' Stand-in for the vendor's servers: the update server (www.updates.example, UpdateServer.vb) and
' the licence and asset server (api.example, AssetLibrary.vb), answered by one small HTTP server
' on 127.0.0.1. The programs reach it through the setting http_proxy=http://127.0.0.1:<port>, so
' the addresses in their code stay as they are.
'
'     mono WebServices.exe [port] [releases folder] [library folder]
'
' By default port 8080 and the folders "releases" and "library" in the current folder.
Module Program

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Dim server As New Server(If(args.Length > 1, args(1), "releases"), If(args.Length > 2, args(2), "library"))
        Console.WriteLine("Listening on 127.0.0.1:" & server.Start(port))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
