''' <summary>
''' Runs ParCommClient's worker thread against a TcpListener on 127.0.0.1, and against a socat pty
''' pair whose COMn link Mono opens as the serial port (the modem-line shim must be preloaded).
''' </summary>
Public Class ParCommClientTests
    Implements IDisposable

    ''' <summary>
    ''' The handlers may run on the client's worker thread, so each list is locked while it is
    ''' changed or copied.
    ''' </summary>
    Private WithEvents m_Client As New ParCommClient()
    Private ReadOnly m_Results As New List(Of ParCommClient.CommError)
    Private ReadOnly m_Received As New List(Of Byte)
    Private m_Listener As TcpListener
    Private m_Socat As Process

    Private Sub Client_CommResult(ByVal nError As ParCommClient.CommError) Handles m_Client.CommResult
        SyncLock m_Results
            m_Results.Add(nError)
        End SyncLock
    End Sub

    Private Sub Client_MsgRecieved(ByVal inBuf() As Byte) Handles m_Client.MsgRecieved
        SyncLock m_Received
            m_Received.AddRange(inBuf)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The worker is stopped first, before the listener or socat it talks to is taken away.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Client.StopThread()
        If m_Listener IsNot Nothing Then m_Listener.Stop()
        If m_Socat IsNot Nothing AndAlso Not m_Socat.HasExited Then m_Socat.Kill()
    End Sub

    ''' <summary>
    ''' Polls every 10 ms for up to 5 s, then asserts once more, so a late success still passes and
    ''' a timeout fails with "timed out".
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim sw = Stopwatch.StartNew()
        Do Until condition() OrElse sw.ElapsedMilliseconds > 5000
            Thread.Sleep(10)
        Loop
        Assert.True(condition(), "timed out")
    End Sub

    Private Function Received() As Byte()
        SyncLock m_Received
            Return m_Received.ToArray()
        End SyncLock
    End Function

    Private Function ConnectTcp() As Socket
        ' Port 0 lets the system pick a free port, which is then read back from LocalEndpoint for
        ' the client.
        m_Listener = New TcpListener(IPAddress.Loopback, 0)
        m_Listener.Start()
        m_Client.CommType = CommInterface.TCPIP
        m_Client.IPAddr = "127.0.0.1"
        m_Client.IPPort = CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        m_Client.StartThread()
        ' AcceptSocket blocks until the client connects. ReceiveTimeout keeps a later Receive on
        ' the peer from hanging the test.
        Dim peer = m_Listener.AcceptSocket()
        peer.ReceiveTimeout = 5000
        WaitFor(Function() m_Results.Count > 0)
        ' The first CommResult must be the only one so far, and it must be SUCCESS.
        Assert.Equal(ParCommClient.CommError.COMMERR_SUCCESS, Assert.Single(m_Results))
        Return peer
    End Function

    ''' <summary>
    ''' This loops because Read may return fewer bytes than asked for. At end of stream the rest
    ''' stays zero, so a short stream shows up as a mismatch in Assert.Equal.
    ''' </summary>
    Private Shared Function ReadExactly(ByVal s As Stream, ByVal count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got = 0
        Do While got < count
            Dim n = s.Read(buf, got, count - got)
            If n = 0 Then Exit Do
            got += n
        Loop
        Return buf
    End Function

    <Fact>
    Public Sub TcpSendsQueuedMessagesInOrderAndRaisesReceivedBytes()
        Dim peer = ConnectTcp()
        m_Client.QueueWrite({1, 2})
        m_Client.QueueWrite({3, 4, 5})

        ' The two queued messages arrive as five bytes in queue order.
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, ReadExactly(New NetworkStream(peer), 5))

        peer.Send(New Byte() {9, 8, 7})
        ' The reply may come in more than one MsgRecieved block, which is why the bytes are
        ' gathered and waited on by length.
        WaitFor(Function() Received().Length = 3)
        Assert.Equal(New Byte() {9, 8, 7}, Received())
        Assert.True(m_Client.Connected)
    End Sub

    <Fact>
    Public Sub SilentPeerPastDeadTimeDropsConnection()
        m_Client.DeadTime = 1
        ConnectTcp()
        Assert.True(m_Client.Connected)

        ' The link is down only for a pass or two before it is opened again, too briefly to poll
        ' for, so the drop shows as a second SUCCESS and a new connection at the listener.
        WaitFor(Function() m_Results.Count >= 2)
        Assert.Equal(ParCommClient.CommError.COMMERR_SUCCESS, m_Results(1))
        ' A pending connection means the client dialled again after dropping the silent link.
        Assert.True(m_Listener.Pending())
    End Sub

    <Fact>
    Public Sub PortNobodyListensOnGivesNoConnectUntilItListens()
        ' Starting and at once stopping a listener on port 0 yields a port with nothing listening
        ' on it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        m_Client.IPPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        m_Client.CommType = CommInterface.TCPIP
        m_Client.IPAddr = "127.0.0.1"

        m_Client.StartThread()

        WaitFor(Function() m_Results.Count > 0)
        Assert.Equal(ParCommClient.CommError.COMMERR_NOCONNECT, m_Results(0))
        Assert.False(m_Client.Connected)

        m_Listener = New TcpListener(IPAddress.Loopback, m_Client.IPPort)
        m_Listener.Start()
        ' The client keeps retrying after NOCONNECT, so it connects once a listener appears on
        ' that port.
        WaitFor(Function() m_Client.Connected)
    End Sub

    <Fact>
    Public Sub StopThreadEndsTheLoopAndClosesTheLink()
        Dim peer = ConnectTcp()
        ' The private ActiveThread field is read so the test can check that the worker ends.
        Dim worker = CType(GetType(ParCommClient).GetField("ActiveThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(m_Client), Thread)

        m_Client.StopThread()

        Assert.True(worker.Join(5000))
        ' Receive returns 0 only when the client has shut down its side of the connection.
        Assert.Equal(0, peer.Receive(New Byte(0) {}))
    End Sub

    ''' <summary>Starts socat with COMn and PEERn in the working directory; returns PEERn's path.</summary>
    Private Function ConnectSerial(ByVal port As Integer) As String
        Dim peerPath = Path.Combine(Environment.CurrentDirectory, "PEER" & port)
        ' File.Delete ignores missing files, so stale links from an earlier run are cleared
        ' without a check.
        File.Delete("COM" & port)
        File.Delete(peerPath)
        m_Socat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link=COM{0} pty,raw,echo=0,link={1}", port, peerPath)) With {.UseShellExecute = False})
        ' Both pty links must exist before the client opens COMn.
        WaitFor(Function() File.Exists("COM" & port) AndAlso File.Exists(peerPath))
        m_Client.CommType = CommInterface.Serial
        m_Client.SerialPort = port
        m_Client.StartThread()
        WaitFor(Function() m_Results.Count > 0)
        Assert.Equal(ParCommClient.CommError.COMMERR_SUCCESS, Assert.Single(m_Results))
        Return peerPath
    End Function

    <Fact>
    Public Sub SerialCarriesBytesBothWaysAndReportsLines()
        Dim peer = ConnectSerial(51)
        ' &HB0 is CTS &H10 plus DSR &H20 plus CD &H80; the ring bit &H40 is never set.
        Assert.Equal(&HB0, m_Client.SerialLineStatus())

        m_Client.QueueWrite({&H10, &H20, &H30})
        Using reader = File.OpenRead(peer)
            Assert.Equal(New Byte() {&H10, &H20, &H30}, ReadExactly(reader, 3))
        End Using

        ' Bytes written to the peer end come out of the COMn end that the client reads.
        File.WriteAllBytes(peer, {&HA1, &HB2})
        WaitFor(Function() Received().Length = 2)
        Assert.Equal(New Byte() {&HA1, &HB2}, Received())
    End Sub

    <Fact>
    Public Sub SerialRtsToggleStillDeliversBytes()
        m_Client.RTSMode = SerialSettings.RTSMode.rtsToggle
        m_Client.RTSOnDelay = 5
        m_Client.RTSOffDelay = 5
        Dim peer = ConnectSerial(52)
        m_Client.QueueWrite({1, 2, 3, 4})
        m_Client.QueueWrite({5})

        Using reader = File.OpenRead(peer)
            Assert.Equal(New Byte() {1, 2, 3, 4, 5}, ReadExactly(reader, 5))
        End Using
        ' After the first SUCCESS, no further CommResult is expected while RTS toggles around each
        ' write.
        Assert.Empty(m_Results.Skip(1))
    End Sub
End Class
