' Starts the stand-ins for the update server and the K-server on 127.0.0.1.
Module Program
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.WriteLine("ServerStubs.exe <update-server port> <K-server port> <volumes folder> [client folder] [K-server password]")
            Return
        End If
        Dim updateServer As New UpdateServer(CInt(args(0)), args(2)) With {.ClientFolder = If(args.Length > 3, args(3), args(2))}
        Dim kServer As New KServer(CInt(args(1)), If(args.Length > 4, args(4), "kodeks"))
        Console.WriteLine($"Сервер обновлений (URL): {updateServer.Url}")
        Console.WriteLine($"Кодекс-Сервер (kServerURL): {kServer.Url}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
