' Starts the stand-in for the carrier's address-validation server, which cannot be reached from here:
' dotnet run --project stubs/UpsServer -- PORT ACCESSLICENSE USERID PASSWORD PROXYID PROXYPASSWORD
Module Program

    Sub Main(ByVal args As String())
        If args.Length <> 6 Then
            Console.Error.WriteLine("usage: UpsServer PORT ACCESSLICENSE USERID PASSWORD PROXYID PROXYPASSWORD")
            Environment.Exit(2)
        End If
        Dim server As New AddressValidationServer(CInt(args(0)), args(1), args(2), args(3), args(4), args(5))
        server.Start()
        Console.WriteLine("UpsServer listening on http://127.0.0.1:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
