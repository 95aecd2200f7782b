' Starts the stand-in printer (see Printer.vb) on 127.0.0.1: StandInPrinter.exe [port], port 8123
' by default, until the process is stopped.
Module Program

    Sub Main(args As String())
        Dim p As New Printer(If(args.Length > 0, CInt(args(0)), 8123))
        Console.WriteLine("Stand-in printer listening on http://127.0.0.1:" & p.Port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
