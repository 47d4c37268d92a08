' Tests of class Application against the stand-in microscope server, each with its own server on
' 127.0.0.1:1236; they share the port, so they do not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ApplicationTests
    Implements IDisposable

    Private Shared ReadOnly TestState As String() = {
        "pixelsPerLine = 3", "linesPerFrame = 2", "samplesPerPixel = 2",
        "motorPosition X 0 = 0.001", "motorPosition Z 1 = -2E-05",
        "etlResponse 0 0 = 0", "etlResponse 0 1 = 1", "etlResponse 1 0 = 0.0001", "etlResponse 1 1 = 3",
        "etlResponse 2 0 = 0.0003", "etlResponse 2 1 = 4",
        "table 1 = one", "table 1 2 = one two"}

    Private m_server As MicroscopeServer
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts with a fresh, unconnected
    ''' Application.
    ''' </summary>
    Private ReadOnly m_app As New Application()

    Private Sub Start(Optional ByVal state As String() = Nothing)
        m_server = MicroscopeServer.Start(If(state, TestState))
        Assert.True(m_app.Connect("127.0.0.1"))
    End Sub

    ''' <summary>
    ''' Runs after each test, which frees port 1236 for the next one. The null check covers tests
    ''' that never started a server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_app.Disconnect()
        m_server?.Stop()
    End Sub

    <Fact>
    Public Sub ConnectByDefaultAddressExplicitAddressAndPassword()
        m_server = MicroscopeServer.Start(TestState)
        Assert.True(m_app.Connect())
        Assert.True(m_app.Connected())
        ' Already connected: the new password is ignored.
        Assert.True(m_app.Connect("127.0.0.1", "wrong"))
        Assert.Equal("3", m_app.GetState("pixelsPerLine"))
        m_app.Disconnect()
        Assert.True(m_app.Connect("127.0.0.1"))
        Assert.Equal("3", m_app.GetState("pixelsPerLine"))
        m_app.Disconnect()
        m_server.Stop()

        ' This server drops any connection whose first line does not begin with "secret".
        m_server = MicroscopeServer.Start(TestState, "secret")
        Assert.True(m_app.Connect("127.0.0.1", "secret"))
        Assert.Equal("3", m_app.GetState("pixelsPerLine"))
    End Sub

    <Fact>
    Public Sub ConnectWithNothingListeningFails()
        ' The previous test's Dispose has stopped its server, so nothing listens on the port.
        Assert.False(m_app.Connect("127.0.0.1"))
        Assert.False(m_app.Connected())
    End Sub

    <Fact>
    Public Sub DisconnectedCallsReturnTheirNotConnectedValues()
        Start()
        m_app.Disconnect()
        Dim samplesRead As Integer
        Assert.False(m_app.Connected())
        Assert.False(m_app.SendScriptCommands("-gts pixelsPerLine"))
        Assert.Equal("", m_app.GetState("pixelsPerLine"))
        Assert.True(Double.IsNaN(m_app.GetETLValue(0)))
        Assert.True(Double.IsNaN(m_app.GetMotorPosition("X")))
        Assert.Null(m_app.GetImage(0))
        Assert.Null(m_app.GetImage(0, 3, 2))
        Assert.False(m_app.DroppedData())
        Assert.Null(m_app.ReadRawDataStream(samplesRead))
        ' The address form of the call reports 0 samples written when there is no connection.
        Assert.Equal(0, m_app.ReadRawDataStream(Environment.ProcessId, 0, 1))
        Assert.Equal(0, m_app.SamplesPerPixel())
    End Sub

    ''' <summary>
    ''' Runs calls against a server on 127.0.0.1:1236 that answers each of the first ten requests but
    ''' -x with answer, or with nothing if answer is Nothing, and returns the request lines it received.
    ''' </summary>
    Private Function RequestsToAFakeServer(ByVal answer As String, ByVal calls As Action) As String()
        Dim fake As New TcpListener(IPAddress.Loopback, 1236)
        fake.Start()
        Try
            Assert.True(m_app.Connect("127.0.0.1"))
            Using peer As TcpClient = fake.AcceptTcpClient()
                Dim requests As New List(Of String)
                ' The reader loop ends when Disconnect closes the connection, so serving.Wait
                ' returns only after the client hangs up.
                Dim serving As Task = Task.Run(
                    Sub()
                        Dim reader As New StreamReader(peer.GetStream())
                        Dim writer As New StreamWriter(peer.GetStream()) With {.AutoFlush = True}
                        Dim line As String = reader.ReadLine()
                        While (line IsNot Nothing)
                            requests.Add(line)
                            If (answer IsNot Nothing AndAlso requests.Count <= 10 AndAlso line <> "-x") Then writer.WriteLine(answer)
                            line = reader.ReadLine()
                        End While
                    End Sub)
                ' A 100 ms timeout with 2 retries makes 3 tries per call, which is the count
                ' asserted below.
                m_app.SetTimeoutAndRetries(100, 2)
                calls()
                m_app.Disconnect()
                serving.Wait()
                Return requests.ToArray()
            End Using
        Finally
            fake.Stop()
        End Try
    End Function

    <Fact>
    Public Sub CallsGiveUpAfterTheirRetriesAgainstASilentOrRefusingServer()
        Dim requests As String() = RequestsToAFakeServer(Nothing, Sub() Assert.Equal("", m_app.GetState("pixelsPerLine")))
        ' Arguments travel separated by Chr(1), so GetState("pixelsPerLine") goes out as "-gts",
        ' Chr(1), "pixelsPerLine".
        Assert.Equal(3, requests.Count(Function(line) line = "-gts" & Chr(1) & "pixelsPerLine"))
        ' A line other than ACK counts as a failed try too.
        requests = RequestsToAFakeServer("ERROR", Sub() Assert.False(m_app.SendScriptCommands("-dd")))
        Assert.Equal(3, requests.Count(Function(line) line = "-dd"))
    End Sub

    <Fact>
    Public Sub SendScriptCommandsRaisesOneEventPerReplyLine()
        Start()
        Dim responses As New List(Of String)
        AddHandler m_app.ScriptCommandResponse, Sub(response) responses.Add(response)
        Assert.True(m_app.SendScriptCommands("-sts objective ""20x water"" -sts label 'say ""hi""'" & vbCrLf &
                                             "-gts objective  -gts label -gst label" & vbCrLf))
        Assert.Equal({"20x water", "say ""hi""", "Unknown command: -gst"}, responses)
    End Sub

    <Fact>
    Public Sub GetStateByKeyIndexAndSubindex()
        Start()
        Assert.Equal("3", m_app.GetState("pixelsPerLine"))
        ' The index is joined to the key with a space, which looks up "table 1".
        Assert.Equal("one", m_app.GetState("table", "1"))
        Assert.Equal("one two", m_app.GetState("table", "1", "2"))
        Assert.Equal("", m_app.GetState("missing"))
    End Sub

    <Fact>
    Public Sub PixelsPerLineAndLinesPerFrame()
        Start()
        Assert.Equal(3, m_app.PixelsPerLine())
        Assert.Equal(2, m_app.LinesPerFrame())
    End Sub

    <Fact>
    Public Sub GetETLValueInterpolatesTheResponseTable()
        Start()
        ' 0.00005 lies between the first two points: 1 + 0.00005 * (3 - 1) / 0.0001 = 2.
        Assert.Equal(2.0, m_app.GetETLValue(0.00005), 9)
        ' 0.0004 is past the last point, so the last segment is extended: 3 + (0.0004 - 0.0001) *
        ' (4 - 3) / 0.0002 = 4.5.
        Assert.Equal(4.5, m_app.GetETLValue(0.0004), 9)
    End Sub

    <Fact>
    Public Sub GetMotorPositionOfAnAxisWithAndWithoutIndex()
        Start()
        Assert.Equal(0.001, m_app.GetMotorPosition("X"))
        Assert.Equal(-0.00002, m_app.GetMotorPosition("Z", 1))
    End Sub

    Private Shared Sub AssertFrame(ByVal channel As Integer, ByVal pixelsPerLine As Integer, ByVal image As UInt32(,))
        Assert.Equal({pixelsPerLine, 2}, {image.GetLength(0), image.GetLength(1)})
        For x As Integer = 0 To pixelsPerLine - 1
            For y As Integer = 0 To 1
                Assert.Equal(CUInt(channel * 1000 + y * pixelsPerLine + x), image(x, y))
            Next
        Next
    End Sub

    <Fact>
    Public Sub GetImageReadsTheFrameOfAChannel()
        Start()
        AssertFrame(0, 3, m_app.GetImage(0))
        ' This overload passes the frame size explicitly instead of reading it from the server.
        AssertFrame(2, 3, m_app.GetImage(2, 3, 2))
        ' A new size gets a new buffer.
        m_app.SendScriptCommands("-sts pixelsPerLine 4")
        AssertFrame(1, 4, m_app.GetImage(1))
        ' After a reconnect the buffer of the same size is pinned again.
        m_app.Disconnect()
        Assert.True(m_app.Connect("127.0.0.1"))
        AssertFrame(1, 4, m_app.GetImage(1))
    End Sub

    <Fact>
    Public Sub GetImageWithoutPixelsPerLineGivesNothing()
        Start({"linesPerFrame = 2"})
        Assert.Null(m_app.GetImage(0))
    End Sub

    <Fact>
    Public Sub DroppedDataTellsOfAFrameThatReplacedUnreadData()
        Start()
        Dim samplesRead As Integer
        m_app.GetImage(0)
        m_app.ReadRawDataStream(samplesRead)
        ' 3 x 2 pixels times 2 samples per pixel gives 12 samples.
        Assert.Equal(12, samplesRead)
        Assert.False(m_app.DroppedData())
        m_app.GetImage(0)
        m_app.GetImage(0)
        Assert.True(m_app.DroppedData())
        ' Reading the flag resets it.
        Assert.False(m_app.DroppedData())
    End Sub

    <Fact>
    Public Sub ReadRawDataStreamInEachForm()
        Start()
        m_app.GetImage(1)
        Dim samplesRead As Integer
        ' Channel 1 starts at 1000 and each value appears twice, once per sample.
        Assert.Equal({1000S, 1000S, 1001S}, m_app.ReadRawDataStream(3, samplesRead))
        Assert.Equal(3, samplesRead)

        Dim own(3) As Short
        ' Pinning keeps the array at a fixed address while the server writes into this process's
        ' memory.
        Dim handle As GCHandle = GCHandle.Alloc(own, GCHandleType.Pinned)
        Try
            Assert.Equal(4, m_app.ReadRawDataStream(Environment.ProcessId, handle.AddrOfPinnedObject().ToInt64(), 4))
        Finally
            handle.Free()
        End Try
        ' These are the next four samples after the three already read.
        Assert.Equal({1001S, 1002S, 1002S, 1003S}, own)

        ' 12 - 3 - 4 = 5 samples remain. The returned buffer may be longer, so only its first five
        ' entries are compared.
        Dim rest As Short() = m_app.ReadRawDataStream(samplesRead)
        Assert.Equal(5, samplesRead)
        Assert.Equal({1003S, 1004S, 1004S, 1005S, 1005S}, rest.Take(5))

        ' After a reconnect the buffer of the same size is pinned again.
        m_app.Disconnect()
        Assert.True(m_app.Connect("127.0.0.1"))
        m_app.GetImage(1)
        Assert.Equal({1000S, 1000S, 1001S}, m_app.ReadRawDataStream(3, samplesRead))
    End Sub

    <Fact>
    Public Sub SamplesPerPixel()
        Start()
        Assert.Equal(2, m_app.SamplesPerPixel())
    End Sub

    <Fact>
    Public Sub VersionIsTheLibraryAssemblyVersion()
        ' The version comes from the library assembly, not from the server.
        Assert.Equal(GetType(Application).Assembly.GetName().Version.ToString(), m_app.Version())
    End Sub
End Class
