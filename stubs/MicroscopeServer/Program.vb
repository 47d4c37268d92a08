' Starts the stand-in for the microscope server that src/Application.vb talks to:
'   dotnet run --project stubs/MicroscopeServer [-- STATEFILE [PASSWORD]]
Module Program
    Sub Main(ByVal args As String())
        Dim stateFile As String = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "state.txt"))
        MicroscopeServer.Start(File.ReadAllLines(stateFile), If(args.Length > 1, args(1), Nothing))
        Console.WriteLine("Microscope server stand-in listening on 127.0.0.1:1236 with " & stateFile)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
