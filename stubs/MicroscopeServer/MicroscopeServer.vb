' A stand-in for the microscope server that src/Application.vb talks to. It commands no device:
' it keeps a table of state values, makes frames from a formula and queues their raw samples,
' and answers the library's requests on 127.0.0.1 port 1236 from that state.

''' <summary>
''' Listens on 127.0.0.1 port 1236 and answers each request line with "ACK", the reply lines of
''' its commands and "DONE".
''' </summary>
Public Class MicroscopeServer
    Private ReadOnly m_state As New Dictionary(Of String, String)
    Private ReadOnly m_password As String
    Private ReadOnly m_listener As New TcpListener(IPAddress.Loopback, 1236)
    ' Raw samples of acquired frames not yet read, and whether unread samples were dropped.
    Private ReadOnly m_rawData As New Queue(Of Short)
    Private m_dropped As Boolean = False
    Private ReadOnly m_sync As New Object

    Private Sub New(ByVal stateLines As IEnumerable(Of String), ByVal password As String)
        ' Each line: key [index [subindex]] = value
        For Each line As String In stateLines
            Dim equals As Integer = line.IndexOf("="c)
            If (equals > 0) Then m_state(EntryKey(line.Substring(0, equals).Split(" "c))) = line.Substring(equals + 1).Trim()
        Next
        m_password = password
    End Sub

    ''' <summary>
    ''' Starts listening with the lines of a state file. With a password, the first line of each
    ''' connection must begin with it.
    ''' </summary>
    Public Shared Function Start(ByVal stateLines As IEnumerable(Of String), Optional ByVal password As String = Nothing) As MicroscopeServer
        Dim server As New MicroscopeServer(stateLines, password)
        server.m_listener.Start()
        Call New Thread(AddressOf server.Listen) With {.IsBackground = True}.Start()
        Return server
    End Function

    Public Sub [Stop]()
        m_listener.Stop()
    End Sub

    Private Sub Listen()
        Try
            While True
                Dim client As TcpClient = m_listener.AcceptTcpClient()
                Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
            End While
        Catch ex As Exception
            ' Stop was called.
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Try
                Dim reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.NewLine = vbCrLf}
                Dim line As String = reader.ReadLine()
                If (m_password IsNot Nothing) Then
                    If (line Is Nothing OrElse Not line.StartsWith(m_password)) Then Return
                    line = line.Substring(m_password.Length)
                End If
                While (line IsNot Nothing)
                    Dim replies As New List(Of String)
                    For Each command As List(Of String) In SplitCommands(line)
                        If (command(0) = "-x") Then Return
                        replies.AddRange(Execute(command(0), command.Skip(1).ToArray()))
                    Next
                    writer.WriteLine("ACK")
                    For Each reply As String In replies
                        writer.WriteLine(reply)
                    Next
                    writer.WriteLine("DONE")
                    writer.Flush()
                    line = reader.ReadLine()
                End While
            Catch ex As Exception
                ' The client went away or sent a request the stand-in cannot carry out.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Splits a line at Chr(1), skipping empty arguments. Each argument that starts with '-' and a
    ''' letter begins a command.
    ''' </summary>
    Private Shared Function SplitCommands(ByVal line As String) As List(Of List(Of String))
        Dim commands As New List(Of List(Of String))
        For Each argument As String In line.Split(Chr(1))
            If (argument.Length > 1 AndAlso argument(0) = "-"c AndAlso Char.IsLetter(argument(1))) Then
                commands.Add(New List(Of String))
            End If
            If (argument.Length > 0 AndAlso commands.Count > 0) Then commands.Last().Add(argument)
        Next
        Return commands
    End Function

    Private Function Execute(ByVal name As String, ByVal args As String()) As String()
        SyncLock m_sync
            Select Case name
                Case "-gts"
                    Return Lookup(EntryKey(args))
                Case "-sts"
                    m_state(EntryKey(args.Take(args.Length - 1))) = args.Last()
                    Return {}
                Case "-ge"
                    Return EtlDrive(Double.Parse(args(0), CultureInfo.InvariantCulture))
                Case "-gmp"
                    Return Lookup(EntryKey({"motorPosition", args(0), If(args.Length > 1, args(1), "0")}))
                Case "-spp"
                    Return Lookup("samplesPerPixel")
                Case "-gi"
                    AcquireFrame(Integer.Parse(args(0)), Integer.Parse(args(1)), Long.Parse(args(2)))
                    Return {}
                Case "-rrd"
                    Return {ReadRawData(Integer.Parse(args(0)), Long.Parse(args(1)), Integer.Parse(args(2))).ToString()}
                Case "-dd"
                    Dim dropped As Boolean = m_dropped
                    m_dropped = False
                    Return {dropped.ToString()}
                Case Else
                    Return {"Unknown command: " & name}
            End Select
        End SyncLock
    End Function

    Private Shared Function EntryKey(ByVal parts As IEnumerable(Of String)) As String
        Return String.Join(" ", parts.Where(Function(part) part.Length > 0))
    End Function

    Private Function Lookup(ByVal key As String) As String()
        Dim value As String = Nothing
        Return If(m_state.TryGetValue(key, value), {value}, {})
    End Function

    Private Function Number(ByVal key As String) As Double
        Return Double.Parse(m_state(key), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The drive interpolated linearly between the two etlResponse points around position; the
    ''' end segments are extended beyond the ends.
    ''' </summary>
    Private Function EtlDrive(ByVal position As Double) As String()
        Dim count As Integer = 0
        While (m_state.ContainsKey("etlResponse " & count & " 0") AndAlso m_state.ContainsKey("etlResponse " & count & " 1"))
            count += 1
        End While
        If (count < 2) Then Return {}
        Dim k As Integer = 0
        While (k < count - 2 AndAlso position > Number("etlResponse " & (k + 1) & " 0"))
            k += 1
        End While
        Dim p0 As Double = Number("etlResponse " & k & " 0"), p1 As Double = Number("etlResponse " & (k + 1) & " 0")
        Dim d0 As Double = Number("etlResponse " & k & " 1"), d1 As Double = Number("etlResponse " & (k + 1) & " 1")
        Return {(d0 + (position - p0) * (d1 - d0) / (p1 - p0)).ToString(CultureInfo.InvariantCulture)}
    End Function

    ''' <summary>
    ''' Makes one frame, writes it into the client's image buffer as UInt32(pixelsPerLine - 1,
    ''' linesPerFrame - 1) and queues its raw samples, dropping those of an unread earlier frame.
    ''' </summary>
    Private Sub AcquireFrame(ByVal channel As Integer, ByVal processId As Integer, ByVal address As Long)
        Dim pixelsPerLine As Integer = CInt(Number("pixelsPerLine"))
        Dim linesPerFrame As Integer = CInt(Number("linesPerFrame"))
        Dim samplesPerPixel As Integer = If(m_state.ContainsKey("samplesPerPixel"), CInt(Number("samplesPerPixel")), 1)
        Dim pixels(pixelsPerLine * linesPerFrame - 1) As UInt32
        If (m_rawData.Count > 0) Then
            m_rawData.Clear()
            m_dropped = True
        End If
        For y As Integer = 0 To linesPerFrame - 1
            For x As Integer = 0 To pixelsPerLine - 1
                Dim value As Integer = (channel * 1000 + y * pixelsPerLine + x) Mod 32768
                pixels(x * linesPerFrame + y) = CUInt(value)
                For sample As Integer = 1 To samplesPerPixel
                    m_rawData.Enqueue(CShort(value))
                Next
            Next
        Next
        WriteMemory(processId, address, pixels)
    End Sub

    ''' <summary>
    ''' Moves up to size samples from the head of the raw stream into the client's buffer.
    ''' </summary>
    Private Function ReadRawData(ByVal processId As Integer, ByVal address As Long, ByVal size As Integer) As Integer
        Dim samples(Math.Min(size, m_rawData.Count) - 1) As Short
        For i As Integer = 0 To samples.Length - 1
            samples(i) = m_rawData.Dequeue()
        Next
        WriteMemory(processId, address, samples)
        Return samples.Length
    End Function

    ''' <summary>
    ''' Writes the values into another process's memory at address, as the real server writes
    ''' into the library's pinned buffers.
    ''' </summary>
    Private Shared Sub WriteMemory(ByVal processId As Integer, ByVal address As Long, ByVal values As Array)
        Dim bytes(Buffer.ByteLength(values) - 1) As Byte
        If (bytes.Length = 0) Then Return
        Buffer.BlockCopy(values, 0, bytes, 0, bytes.Length)
        Using memory As New FileStream("/proc/" & processId & "/mem", FileMode.Open, FileAccess.Write)
            memory.Seek(address, SeekOrigin.Begin)
            memory.Write(bytes, 0, bytes.Length)
        End Using
    End Sub
End Class
