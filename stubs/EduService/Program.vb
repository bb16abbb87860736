' Starts the EduService stand-in (see Server.vb): EduServiceStub.exe [port] [data folder].
Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8731)
        Dim folder As String = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        Dim s As New Server(port, folder)
        s.Start()
        Console.WriteLine("EduService stand-in on http://127.0.0.1:" & port & "/EduService.asmx; Enter stops it.")
        Console.ReadLine()
        s.Stop()
    End Sub
End Module
