Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text

Module modGUIDs
    'These GUIDs MUST stay the same after rebuilding the DLL. If these are changed, old clients
    'will not be able to connect to the new server. To prevent this from happening, a new set of
    'GUIDs needs to be generated using GUIDGen.exe (In the Tools menu of Visual Studio). CAREFUL!
    Public Const ClassId As String = "F4C5B198-9E46-4370-A727-A4A5244D73DF"
    Public Const InterfaceId As String = "D855545D-5D18-49bc-AD2F-F8FACA1620FC"
    Public Const EventsId As String = "52D7546C-842E-4f1a-A28A-A2F828AFACC3"
End Module
''' <summary>
''' Controls and retrieves state from a PrairieView microscope server.
''' </summary>
<ComClass(ClassId, InterfaceId, EventsId)> _
Public Class Application

    ' The TcpClient and NetworkStream (and derived readers and writers) of the
    ' microscope server.
    Private m_connected As Boolean = False
    ''' <summary>
    ''' This lock guards the shared reader, writer, connection flag and pinned buffers.
    ''' </summary>
    Private m_oSync As New Object
    Private m_oClient As TcpClient
    Private m_oWriter As StreamWriter
    Private m_oReader As StreamReader

    ' The maximum number of times to try to re-read a value when the Microsoft
    ' Communications Framework complains.
    Private m_numRetries As Integer = 5


    '=============================================================================
    ' Event Handlers
    '=============================================================================

    ''' <summary>
    ''' Called when the microscope server sends a response to a command executed
    ''' using SendScriptCommands.
    ''' </summary>
    ''' <param name="response">The response.</param>
    Public Event ScriptCommandResponse(ByVal response As String)


    '=============================================================================
    ' Connection handling
    '=============================================================================

    Public Function Connected() As Boolean
        Return m_connected
    End Function

    ''' <summary>
    ''' Establishes a connection to a PrairieView instance.
    ''' </summary>
    ''' <param name="IPAddress">The IP address of PrairieView.  IPAddress
    ''' should be NULL (Visual Basic and .NET) or Nothing (vbscript) to 
    ''' connect to the server on the local machine.</param>
    Public Function Connect( _
            Optional ByVal IPAddress As String = Nothing, _
            Optional ByVal password As String = Nothing) As Boolean
        SyncLock m_oSync
            ' When already connected, the new address and password are ignored.
            If (m_connected = True) Then
                Return True
            Else
                Try
                    ' Initialize our communicator.  At this point we haven't actually
                    ' made any contact with the server.
                    If IPAddress Is Nothing Then _
                        IPAddress = System.Net.IPAddress.Loopback.ToString
                    ' The constructor resolves the host and connects synchronously on fixed port
                    ' 1236. Any failure throws and ends in the Catch below.
                    m_oClient = New TcpClient(IPAddress, 1236)
                    m_oClient.NoDelay = True 'Disable nagel algorithm, server side eats cpu when enabled
                    ' This timeout is what makes ReadLine throw, which is what drives every retry
                    ' counter in this class.
                    m_oClient.ReceiveTimeout = 2000

                    Dim oStream As NetworkStream = m_oClient.GetStream()
                    m_oWriter = New StreamWriter(oStream)
                    If (password IsNot Nothing) Then
                        ' The password is written with no line terminator before any command is
                        ' sent. No reply to it is read here.
                        m_oWriter.Write(password)
                        m_oWriter.Flush()
                    End If
                    m_oReader = New StreamReader(oStream)

                    ' The True returned below only means no exception occurred. Connected()
                    ' reports the actual link state.
                    m_connected = m_oClient.Connected
                Catch
                    Return False
                End Try
            End If
            Return True
        End SyncLock
    End Function


    Public Sub Disconnect()
        SyncLock m_oSync
            If m_connected = False Then Exit Sub
            ' The flag is cleared first so that callers after this one see the link as down even
            ' if the write below throws.
            m_connected = False

            Try
                ' Let the server know that we're disconnecting
                ' Use -x (disconnect) instead of -q (quit) so that the user can stay
                ' logged into the server.
                m_oWriter.Write("-x" & vbCrLf)
                m_oWriter.Flush()

            Finally
                m_oWriter = Nothing
                m_oReader = Nothing

                ' Close the TcpClient with a shutdown. The shutdown may fail when the server has
                ' already dropped the link, and the client is closed all the same.
                Try
                    m_oClient.Client.Disconnect(True)
                Catch ex As Exception
                End Try
                m_oClient.Close()
                m_oClient = Nothing

                ' Unpin the image and raw buffers so the GC can move or collect them.
                If (m_hndImage.IsAllocated = True) Then _
                    m_hndImage.Free()
                If (m_hndRawData.IsAllocated = True) Then _
                    m_hndRawData.Free()
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the number of milliseconds to wait for a response before trying again.
    ''' </summary>
    ''' <param name="timeoutms">The time, in milliseconds, to wait for a response from
    ''' the server</param>
    ''' <param name="numRetries">The number of attempts before giving up.</param>
    ''' <remarks>Timeouts can happen for a variety of reasons, and often not because
    ''' the server is unresponsive.  Instead, they can happen due to thread contention
    ''' within .NET and between PrairieView and other applications.  It is (very) 
    ''' strongly recommended that retries are enabled.</remarks>
    Public Sub SetTimeoutAndRetries(ByVal timeoutms As Integer, ByVal numRetries As Integer)

        ' This needs a connected client, since m_oClient is Nothing before Connect and after
        ' Disconnect. Negative values leave a setting unchanged. The timeout goes back to 2000 ms
        ' on every Connect, but the retry count persists.
        If (timeoutms >= 0) Then m_oClient.ReceiveTimeout = timeoutms
        If (numRetries >= 0) Then m_numRetries = numRetries
    End Sub


    '=============================================================================
    ' Script Commands
    '=============================================================================

    ''' <summary>
    ''' Sends a series of commands to the device and waits until the device reports
    ''' that the commands are done.
    ''' </summary>
    ''' <param name="commands">A sequence of commands, delimited by new lines or
    ''' carriage returns.</param>
    ''' <returns>True if the commands completed, false if the commands seemed
    ''' to never complete.</returns>
    ''' <remarks>This call is synchronous (it will block until the device stops
    ''' sending responses), so be sure to use the ScriptCommandResponse event handler
    ''' to get the results of queries back from the device.</remarks>
    Public Function SendScriptCommands(ByVal commands As String) As Boolean

        SyncLock m_oSync
            ' The lock covers the whole send/ACK/DONE exchange so that replies to concurrent calls
            ' cannot interleave on the shared stream.
            If Not m_connected Then Return False

            ' Allocate space for the full string stream.  Save time later by
            ' guessing it will be pretty large.  If not, the StringBuilder will
            ' expand internally.
            Dim writeCommand As New StringBuilder(1048576)

            ' The command string is split into arguments at spaces and line breaks,
            ' except inside double or single quotes.  The quotes themselves are
            ' dropped, and the arguments are separated by Chr(1).  All other
            ' characters are passed through exactly.

            ' Remove any unwanted newlines or spaces at the end of the packet.
            commands = commands.TrimEnd(New Char() {" "c, ControlChars.Cr, ControlChars.Lf})

            Dim inQuote As Boolean = False
            Dim OpeningQuote As Char
            Dim lastParameter As Integer = -1
            Dim nextParameter As Integer = -1
            Dim delimiters As Char() = New Char() {""""c, "'"c, " "c, ControlChars.Cr, ControlChars.Lf}
            Dim quoteChars As Char() = New Char() {""""c, "'"c}
            ' Worked example: the input  -x "a b" c  becomes -x, Chr(1), a b, Chr(1), c. A closing
            ' quote emits no separator of its own; the space after it does. Two delimiters in a
            ' row, such as two spaces or a CR LF pair, produce an empty argument between them. If
            ' a quote is never closed, IndexOf returns -1, the loop ends, and everything after the
            ' opening quote is sent as one argument.
            nextParameter = commands.IndexOfAny(delimiters, lastParameter + 1)
            While (nextParameter >= 0)
                If (inQuote = True) Then
                    inQuote = False
                    writeCommand.Append(commands.Substring(lastParameter + 1, nextParameter - lastParameter - 1))
                    lastParameter = nextParameter
                    nextParameter = commands.IndexOfAny(delimiters, lastParameter + 1)
                ElseIf (quoteChars.Contains(commands(nextParameter))) Then
                    OpeningQuote = commands(nextParameter)
                    inQuote = True
                    writeCommand.Append(commands.Substring(lastParameter + 1, nextParameter - lastParameter - 1))
                    lastParameter = nextParameter
                    ' Inside quotes only the matching quote character ends the argument, so the
                    ' other quote character, spaces and line breaks pass through unchanged.
                    nextParameter = commands.IndexOf(OpeningQuote, lastParameter + 1)
                Else
                    writeCommand.Append(commands.Substring(lastParameter + 1, nextParameter - lastParameter - 1))
                    ' PrairieView commands are separated by Chr(1)
                    writeCommand.Append(Chr(1))
                    lastParameter = nextParameter
                    nextParameter = commands.IndexOfAny(delimiters, lastParameter + 1)
                End If
            End While
            writeCommand.Append(commands.Substring(lastParameter + 1, commands.Length - lastParameter - 1))

            ' Ensure the script is terminated appropriately
            writeCommand.Append(vbCrLf)

            ' Send the commands (retry if something goes wrong; CFs are bad)
            Dim numTries As Integer = 0
            ' Every exchange in this class has the same shape. Write one line, expect a line
            ' starting with "ACK", then read lines until one starts with "DONE". The whole command
            ' is re-sent after each failed read. A line that arrives but is not ACK also causes a
            ' resend, and it counts as a try too.
            While (True)
                m_oWriter.Write(writeCommand.ToString())
                m_oWriter.Flush()
                Try
                    ' A read timeout throws an IOException. A closed stream makes ReadLine return
                    ' Nothing, and StartsWith on Nothing throws too. Both are caught, and counted
                    ' below.
                    If (m_oReader.ReadLine().StartsWith("ACK")) Then Exit While
                Catch ex As Exception
                End Try
                numTries = numTries + 1
                If (numTries > m_numRetries) Then
                    Return False
                End If
            End While

            ' Get the response
            numTries = 0
            While (True)
                Try
                    Dim response As String = m_oReader.ReadLine()
                    If response.StartsWith("DONE") Then
                        Exit While
                    Else
                        ' Handlers run on the calling thread while m_oSync is held. Calls into
                        ' this object from other threads wait until this exchange is done.
                        RaiseEvent ScriptCommandResponse(response)
                    End If
                Catch ex As Exception
                    numTries = numTries + 1
                    ' The reply phase tolerates 360 times more failed reads than the send phase.
                    ' With the defaults of 5 retries and a 2000 ms timeout, that is 1801 failed
                    ' reads, roughly one hour, and the function returns False when the count is
                    ' exceeded.
                    If (numTries > (360 * m_numRetries)) Then
                        Return False
                    End If
                End Try
            End While
            Return True
        End SyncLock
    End Function

    ''' <remarks>Serialized to avoid CF</remarks>
    Public Function PixelsPerLine() As Integer
        ' Val returns a Double, which is converted to Integer. A missing key or a failed read
        ' gives "" and therefore 0.
        Return Val(GetState("pixelsPerLine", ""))
    End Function

    ''' <remarks>Serialized to avoid CF</remarks>
    Public Function LinesPerFrame() As Integer
        Return Val(GetState("linesPerFrame", ""))
    End Function


    ''' <summary>
    ''' Return a string value from the device.
    ''' </summary>
    ''' <returns>A string representing the state value of the specified key,
    ''' index, and subindex, or zero-length string if the key could not be found
    ''' or is not meaningful at the time of the call.</returns>
    ''' <param name="key">The key identifying this state value</param>
    ''' <param name="index">The index of the state value, if any.  Some state values
    ''' are lists of objects (such as a list of displayed analog channels) which can be
    ''' indexed.</param>
    ''' <param name="subindex">The subindex of the state value, if any.  Some state
    ''' values are tables (such as the linear ETL response curve) which need to be
    ''' two-dimensionally indexed.</param>
    Public Function GetState(ByVal key As String, _
                             Optional ByVal index As String = "", _
                             Optional ByVal subindex As String = "") As String

        SyncLock m_oSync
            If Not m_connected Then Return ""

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                ' Worked example: key k, index 1, no subindex gives -gts, Chr(1), k, Chr(1), 1, CR
                ' LF. A subindex is only sent when an index is also given.
                m_oWriter.Write("-gts" & Chr(1) & key & _
                    If(index.Length > 0, Chr(1) & index & _
                        If(subindex.Length > 0, Chr(1) & subindex, ""), "") & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                ' A failed exchange returns "", the same value as an unknown key, so callers
                ' cannot tell the two apart.
                If (iCF > m_numRetries) Then Return ""
            End While

            ' Get the response
            Dim response As String = ""
            iCF = 0
            While (True)
                Try
                    Dim s As String = m_oReader.ReadLine()
                    If s.StartsWith("DONE") Then Exit While
                    ' Only the last line before DONE is kept. Earlier lines are discarded.
                    response = s
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return ""
                End Try
            End While

            Return response
        End SyncLock
    End Function

    ''' <summary>
    ''' Return the Z offset for a given linear ETL value.
    ''' </summary>
    ''' <param name="position">The offset in meters for which to retrieve 
    ''' the linear ETL drive.</param>
    ''' <returns>The Z offset of the current ETL position.</returns>
    ''' <remarks>For efficiency, this function only takes the actual response
    ''' curve into account when returning the ZMotorOffset value.  If PrairieView
    ''' is in the middle of calibrating the objective/ETL, the result of this 
    ''' function may be misleading.</remarks>
    Public Function GetETLValue(position As Double) As Double
        SyncLock m_oSync
            If Not m_connected Then Return Double.NaN

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                m_oWriter.Write("-ge" & Chr(1) & position & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                If (iCF > m_numRetries) Then Return Double.NaN
            End While

            ' Get the response
            Dim response As Double = Double.NaN
            iCF = 0
            While (True)
                Try
                    Dim s As String = m_oReader.ReadLine()
                    If s.StartsWith("DONE") Then Exit While
                    ' The last numeric line before DONE wins. If only DONE arrives, the result
                    ' stays NaN.
                    response = Val(s)
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return Double.NaN
                End Try
            End While

            Return response
        End SyncLock
    End Function

    ''' <summary>
    ''' Return a current position in meters for a given motor axis.
    ''' </summary>
    ''' <param name="axis">The position in meters for the given axis</param>
    ''' <param name="index">An optional index identifying a particular 
    ''' piezoelectric device, if multiple are attached.</param>
    ''' <returns>The coordinate in meters, or 0 if the invalid axis was 
    ''' provided.</returns>
    ''' <remarks>Choosing the wrong axis and/or index is not technically automation
    ''' related, but there is currently no way to relate the actuator id string
    ''' (namely "_motorDevices" and "_motorAxes") to the actual object affected by
    ''' "motorPosition".
    ''' </remarks>
    Public Function GetMotorPosition(ByVal axis As String, _
           Optional ByVal index As Integer = 0) As Double

        SyncLock m_oSync
            If Not m_connected Then Return Double.NaN

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                m_oWriter.Write("-gmp" & Chr(1) & axis & _
                    If(index <> 0, Chr(1) & index.ToString(), "") & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                If (iCF > m_numRetries) Then Return Double.NaN
            End While

            ' Get the response
            Dim response As Double = Double.NaN
            iCF = 0
            While (True)
                Try
                    Dim s As String = m_oReader.ReadLine()
                    If s.StartsWith("DONE") Then Exit While
                    response = Val(s)
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return Double.NaN
                End Try
            End While

            Return response
        End SyncLock
    End Function

    ''' <summary>
    ''' Get an image from the microscope (using a synchronous serialized pipe)
    ''' </summary>
    ''' <param name="channel">The channel (0-based) to obtain</param>
    ''' <returns>An 8 or 16-bit 2d array of values from the microscope.</returns>
    ''' <remarks>This software interface is meant only for communication with
    ''' PrairieLink's internal image pipeline.  It is inefficient for real-time
    ''' communication; long-term plans include writing a higher-bandwidth version.
    ''' Further note that PrairieLink's output is not ergonomic--your software
    ''' design may best dispose with PrairieLink and point ImageBuffers at your
    ''' software directly.  Setting ImageBuffers with PrairieLink is not implemented.
    ''' </remarks>
    Public Function GetImage(ByVal channel As Integer) As UInt32(,)
        ' This check is outside the lock. The overload called below checks again under the lock.
        If Not m_connected Then Return Nothing

        ' Find out how large the image will be and make a buffer for it.
        Dim PixelsPerLine As Integer = Val(GetState("pixelsPerLine", ""))
        ' A zero size means the key was empty, the read failed or the link is down. No buffer is
        ' touched in that case.
        If (PixelsPerLine = 0) Then Return Nothing

        ' The two sizes are read under separate locks, so they come from two separate exchanges.
        Dim LinesPerFrame As Integer = Val(GetState("linesPerFrame", ""))
        If (LinesPerFrame = 0) Then Return Nothing

        Return GetImage(channel, PixelsPerLine, LinesPerFrame)
    End Function

    ''' <summary>
    ''' Get an image from the microscope (using a synchronous serialized pipe)
    ''' </summary>
    ''' <param name="channel">The channel (0-based) to obtain</param>
    ''' <returns>An 8 or 16-bit 2d array of values from the microscope.</returns>
    ''' <remarks>This software interface is meant only for communication with
    ''' PrairieLink's internal image pipeline.  It is inefficient for real-time
    ''' communication; long-term plans include writing a higher-bandwidth version.
    ''' Further note that PrairieLink's output is not ergonomic--your software
    ''' design may best dispose with PrairieLink and point ImageBuffers at your
    ''' software directly.  Setting ImageBuffers with PrairieLink is not implemented.
    ''' </remarks>
    Public Function GetImage(
            ByVal channel As Integer,
            ByVal pixelsPerLine As Integer,
            ByVal linesPerFrame As Integer) As UInt32(,)
        SyncLock m_oSync
            If Not m_connected Then Return Nothing
            ' The buffer is only reallocated when the dimensions change or Disconnect unpinned it.
            ' Otherwise the same array is handed back each time, so the next call overwrites what
            ' an earlier caller received.
            If ((m_iImageBuffer.GetLength(0) <> pixelsPerLine) OrElse _
                (m_iImageBuffer.GetLength(1) <> linesPerFrame) OrElse _
                (m_hndImage.IsAllocated = False)) Then

                ' The old handle is unpinned before the array is replaced. Otherwise the previous
                ' array would stay pinned and never be collected.
                If (m_hndImage.IsAllocated = True) Then _
                    m_hndImage.Free()
                ' The first dimension is pixelsPerLine and the second is linesPerFrame, so
                ' elements are indexed (x, y).
                m_iImageBuffer = New UInt32(pixelsPerLine - 1, linesPerFrame - 1) {}
                ' The array must stay pinned because the server writes into it directly at the
                ' address sent below. That address must not move before DONE arrives.
                m_hndImage = GCHandle.Alloc(m_iImageBuffer, GCHandleType.Pinned)
            End If

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                ' Worked example: channel 0, process 1234 and address A are sent as -gi, Chr(1),
                ' 0, Chr(1), 1234, Chr(1), A, CR LF. The address is sent as a decimal Int64.
                m_oWriter.Write(String.Join(Chr(1), New String() {"-gi", channel.ToString(), _
                    Process.GetCurrentProcess.Id.ToString, _
                    m_hndImage.AddrOfPinnedObject.ToInt64.ToString}) & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                If (iCF > m_numRetries) Then Return Nothing
            End While

            ' Wait for the status
            iCF = 0
            While (True)
                Try
                    Dim s As String = m_oReader.ReadLine()
                    If s.StartsWith("DONE") Then Exit While
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return Nothing
                End Try
            End While

            Return m_iImageBuffer
        End SyncLock
    End Function

    ''' <summary>
    ''' Upper bounds of -1 make a 0 x 0 array. This lets GetLength work before the first call and
    ''' forces an allocation on the first nonzero size.
    ''' </summary>
    Private m_iImageBuffer(-1, -1) As UInt32
    Private m_hndImage As GCHandle

    ''' <summary>
    ''' Checks PrairieView for dropped/out-of-order data.
    ''' </summary>
    ''' <returns>True if a drop event has occurred in the report period, false otherwise</returns>
    ''' <remarks>The timer for this is reset on subsequent status queries.  Status queries do not
    ''' have to happen synchronously.</remarks>
    Public Function DroppedData() As Boolean
        SyncLock m_oSync
            If Not m_connected Then Return False

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                m_oWriter.Write("-dd" & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                If (iCF > m_numRetries) Then Return False
            End While

            Dim bResult As Boolean = False

            ' Get the response
            iCF = 0
            While (True)
                Try
                    Dim s As String = m_oReader.ReadLine()
                    If s.StartsWith("DONE") Then Exit While
                    ' Any reply line starting with "True" (case-sensitive) marks a drop. A failed
                    ' exchange also returns False, the same as no drop.
                    If s.StartsWith("True") Then bResult = True
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return False
                End Try
            End While

            Return bResult
        End SyncLock
    End Function

    ''' <remarks>This code is highly experimental.  In particular, the synchronisation
    ''' contained herein may not be the best methodology; after first running it seems
    ''' that interactions may be taking quite a while.</remarks>
    Public Function ReadRawDataStream(ByRef samplesRead As Integer) As Short()
        ' The default is 4 * 1024 * 1024 = 4,194,304 samples, which is 8 MiB of Int16.
        Return ReadRawDataStream(4 * 1024 * 1024, samplesRead)
    End Function

    ''' <remarks>This code is highly experimental.  In particular, the synchronisation
    ''' contained herein may not be the best methodology; after first running it seems
    ''' that interactions may be taking quite a while.</remarks>
    Public Function ReadRawDataStream(ByVal bufferSize As Integer, _
                                      ByRef samplesRead As Integer) As Short()
        SyncLock m_oSync
            If Not m_connected Then Return Nothing
            ' Sizes below 1 are raised to one sample.
            If (bufferSize < 1) Then bufferSize = 1
            If ((m_iRawDataBuffer.Length <> bufferSize) OrElse (m_hndRawData.IsAllocated = False)) Then

                If (m_hndRawData.IsAllocated = True) Then _
                    m_hndRawData.Free()
                ' bufferSize counts Int16 samples, not bytes.
                ReDim m_iRawDataBuffer(0 To bufferSize - 1)
                m_hndRawData = GCHandle.Alloc(m_iRawDataBuffer, GCHandleType.Pinned)
            End If

            ' The length is sent in samples. The server writes into the pinned array through this
            ' process id and address.
            samplesRead = ReadRawDataStream(Process.GetCurrentProcess.Id,
                                            m_hndRawData.AddrOfPinnedObject.ToInt64,
                                            m_iRawDataBuffer.Length)

            ' Only the first samplesRead entries were filled by this call. The rest of the shared
            ' buffer keeps older contents.
            Return m_iRawDataBuffer
        End SyncLock
    End Function

    ''' <remarks>This code is highly experimental.  In particular, the synchronisation
    ''' contained herein may not be the best methodology; after first running it seems
    ''' that interactions may be taking quite a while.</remarks>
    Public Function ReadRawDataStream(ByVal processId As Integer, _
                                      ByVal bufferAddress As Long, _
                                      ByVal bufferSize As Integer) As Integer
        ' The caller owns the memory at bufferAddress and must keep it pinned and at least
        ' bufferSize samples long until this returns.
        Dim samplesRead As Integer = 0
        SyncLock m_oSync
            If Not m_connected Then Return 0

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                m_oWriter.Write(String.Join(Chr(1), New String() {"-rrd", processId.ToString(), _
                                    bufferAddress.ToString, bufferSize.ToString}) & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                If (iCF > m_numRetries) Then Return 0
            End While

            ' Get the response
            iCF = 0
            While (True)
                Try
                    Dim response As String = m_oReader.ReadLine()
                    If response.StartsWith("DONE") Then
                        Exit While
                    Else
                        ' Val reads a leading number with '.' as the decimal point and gives 0 for
                        ' non-numeric text. The last line before DONE wins.
                        samplesRead = Val(response)
                    End If
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return 0
                End Try
            End While
            Return samplesRead
        End SyncLock
    End Function
    ''' <summary>
    ''' Empty array, Length 0, so the first call always allocates and pins.
    ''' </summary>
    Private m_iRawDataBuffer(-1) As Int16
    Private m_hndRawData As GCHandle

    ''' <summary>
    ''' Get the immutable samples per pixel value (if available).
    ''' </summary>
    ''' <returns>The number of samples available per pixel for an acquisition running at
    ''' scannerFrequency.  If not available, zero is returned.</returns>
    Public Function SamplesPerPixel() As Integer
        Dim numSamples As Integer = 0
        SyncLock m_oSync
            If Not m_connected Then Return 0

            ' Send the command (retry if something goes wrong; CFs are bad)
            Dim iCF As Integer = 0
            While (True)
                m_oWriter.Write("-spp" & vbCrLf)
                m_oWriter.Flush()
                Try
                    If m_oReader.ReadLine().StartsWith("ACK") Then Exit While
                Catch ex As Exception
                End Try
                iCF += 1
                If (iCF > m_numRetries) Then Return 0
            End While

            ' Get the response
            iCF = 0
            While (True)
                Try
                    Dim response As String = m_oReader.ReadLine()
                    If response.StartsWith("DONE") Then
                        Exit While
                    Else
                        ' A failed exchange and an unavailable value both give 0.
                        numSamples = Val(response)
                    End If
                Catch ex As Exception
                    iCF += 1
                    If (iCF > m_numRetries) Then Return 0
                End Try
            End While
            Return numSamples
        End SyncLock
    End Function


    '=============================================================================
    ' Miscellaneous state retrieval.
    '=============================================================================

    ''' <summary>
    ''' Get the version of the current library
    ''' </summary>
    ''' <returns>The version string of the current library.</returns>
    Public Function Version() As String

        ' This is the version of this assembly, not of the server.
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function
End Class
