' Drives a microscope server through class Application:
'   dotnet run --project example -- [address [key [script]]]
Module Example
    ''' <summary>
    ''' WithEvents lets OnResponse be bound to the ScriptCommandResponse event with a Handles
    ''' clause.
    ''' </summary>
    Private WithEvents microscope As New Application()

    ''' <summary>
    ''' Runs once for each reply line that SendScriptCommands gets back, so a script prints one
    ''' "Response:" line per reply.
    ''' </summary>
    Private Sub OnResponse(ByVal response As String) Handles microscope.ScriptCommandResponse
        Console.WriteLine("Response: " & response)
    End Sub

    Function Main(ByVal args As String()) As Integer
        If Not microscope.Connect(If(args.Length > 0, args(0), Nothing)) Then
            Console.WriteLine("Could not connect to the microscope server.")
            Return 1
        End If
        Console.WriteLine("Version: " & microscope.Version())
        Console.WriteLine("Connected: " & microscope.Connected())
        Console.WriteLine("PixelsPerLine x LinesPerFrame: " & microscope.PixelsPerLine() & " x " & microscope.LinesPerFrame())
        Console.WriteLine("SamplesPerPixel: " & microscope.SamplesPerPixel())
        Dim key As String = If(args.Length > 1, args(1), "pixelsPerLine")
        Console.WriteLine("GetState(" & key & "): " & microscope.GetState(key))
        Console.WriteLine("GetMotorPosition(Z): " & microscope.GetMotorPosition("Z"))
        Console.WriteLine("GetETLValue(0.0001): " & microscope.GetETLValue(0.0001))
        Dim image As UInt32(,) = microscope.GetImage(0)
        Console.WriteLine("GetImage(0): " & image.GetLength(0) & " x " & image.GetLength(1) & ", pixel (1, 0) = " & image(1, 0))
        Dim samplesRead As Integer
        ' samplesRead is passed by reference and receives the number of raw samples taken from the
        ' stream.
        microscope.ReadRawDataStream(samplesRead)
        Console.WriteLine("ReadRawDataStream: " & samplesRead & " samples")
        Console.WriteLine("DroppedData: " & microscope.DroppedData())
        ' Runs only when a script is given as the third argument.
        If (args.Length > 2) Then Console.WriteLine("SendScriptCommands: " & microscope.SendScriptCommands(args(2)))
        microscope.Disconnect()
        Return 0
    End Function
End Module
