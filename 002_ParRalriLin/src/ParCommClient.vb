Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs one worker thread that opens the link, then on each pass sends at most one queued message,
''' polls for input and sleeps 5 ms. CommResult and MsgRecieved are raised on that worker thread.
''' </summary>
Friend Class ParCommClient
    'Number Communication Errors
    Public Enum CommError
        COMMERR_SUCCESS = 0
        COMMERR_NOCONNECT = 1
        COMMERR_TIMEOUT = 2
        COMMERR_CTSTIMEOUT = 3
        COMMERR_WRITEFAIL = 4
    End Enum

    Public Event CommResult(ByVal nError As CommError)
    Public Event MsgRecieved(ByVal inBuf() As Byte)
    Private ActiveThread As System.Threading.Thread
    Private ActiveThreadsState As Integer

    Public IPPort As Integer
    Public IPAddr As String
    Public LocalIPAddr As String
    Public Timeout As Integer
    Public Connected As Boolean
    ''' <summary>
    ''' Seconds with no received bytes before the connection is marked as dropped; 0 turns the check
    ''' off.
    ''' </summary>
    Public DeadTime As Integer
    Public CommType As Integer
    Public SerialPort As Integer
    Public BaudRate As Integer
    Public Databits As Integer
    Public StopBits As Integer
    Public Parity As Integer
    Public RTSMode As Integer = 1
    Public DTRMode As Integer = 1
    Public CTSOutFlow As Integer = 0
    Public DSROutFlow As Integer = 0
    Public XonXoff As Integer = 0
    Public LineControl As Boolean = False
    Public CTSEnable As Boolean = False
    Public CTSDelay As Integer = 0
    Public RTSOffDelay As Integer = 0
    Public RTSOnDelay As Integer = 0


    Private m_Running As Boolean = False
    Private m_tcpClient As TcpClient
    Private m_pSerial As ParSerial
    ' Synchronized, since QueueWrite runs on the caller's thread and GetNextWrite on the worker.
    Private m_arrWrites As System.Collections.Queue = System.Collections.Queue.Synchronized(New System.Collections.Queue())

    Public Sub New()
        ActiveThread = Nothing
        DeadTime = 0
        CommType = CommInterface.Serial
        SerialPort = 1
        BaudRate = 19200
        Databits = 8
        StopBits = 0
        Parity = 0
    End Sub

    Public Sub StopThread()
        CloseAllThreads()
    End Sub

    'add to the Queue of data to be written to the port
    Public Sub QueueWrite(ByVal bufIn() As Byte)
        ' Buffers are sent whole, in the order queued, one per loop pass.
        m_arrWrites.Enqueue(bufIn)
    End Sub

    Public Function SerialLineStatus() As Integer
        'Return comm status
        If CommType = CommInterface.Serial AndAlso Not IsNothing(m_pSerial) Then
            Return m_pSerial.CheckLineStatus()
        Else
            Return 0
        End If
    End Function

    Public Sub StartThread()
        Dim ts As System.Threading.ThreadStart = New System.Threading.ThreadStart(AddressOf StartClient)

        ActiveThread = Nothing
        ActiveThread = New System.Threading.Thread(ts)
        ActiveThread.Start()

    End Sub

    'main thread function
    Protected Sub StartClient()
        Dim datLastRead As Date
        ' Holds 1001 bytes, so a longer reply arrives split across several MsgRecieved events.
        Dim buf(1000) As Byte
        Dim blnSleeping As Boolean = False
        Dim blnNeedWrite As Boolean = False
        Dim iRes As Integer
        Dim iBytes As Integer
        Dim arrIn() As Byte

        m_Running = True

        Do While m_Running
            ' open the comm
            Try

                ' Runs before the open attempt, so a silent link is flagged within one pass of
                ' going over DeadTime.
                CheckDeadTime(datLastRead)

                If Connected = False AndAlso blnSleeping = False Then
                    iRes = OpenComm()
                    If iRes = CommError.COMMERR_SUCCESS Then
                        datLastRead = Now
                        Connected = True
                        RaiseEvent CommResult(CommError.COMMERR_SUCCESS)
                    Else
                        Connected = False
                        RaiseEvent CommResult(CommError.COMMERR_NOCONNECT)
                    End If
                End If

            Catch ex As Exception
                RaiseEvent CommResult(CommError.COMMERR_NOCONNECT)
                Connected = False
            End Try
            ' Set while the link is up, so a link that drops is opened again from the pass after
            ' next, and a failed open is tried again on the next pass.
            blnSleeping = Connected

            ' try to read
            Try
                If Connected Then
                    'try writing if there's data queued
                    iRes = WriteToComm()

                    If iRes = WriteStatus.TIMEOUT Then
                        RaiseEvent CommResult(CommError.COMMERR_TIMEOUT)
                    ElseIf iRes = WriteStatus.CTSTIMEOUT Then
                        RaiseEvent CommResult(CommError.COMMERR_CTSTIMEOUT)
                    ElseIf iRes = WriteStatus.WRITEFAIL Then
                        RaiseEvent CommResult(CommError.COMMERR_WRITEFAIL)
                    End If

                    'try reading
                    iBytes = ReadComm(buf)
                    If iBytes > 0 Then
                        datLastRead = Now
                        'the number of bytes read is iBytes -- take those bytes
                        ' and put them into a return array, then call 
                        ' the main controller (which processes the bytes)
                        ReDim arrIn(iBytes - 1)

                        System.Array.Copy(buf, 0, arrIn, 0, iBytes)

                        RaiseEvent MsgRecieved(arrIn)
                    End If
                End If

            Catch
                ' Exceptions from writing land here and clear Connected; read errors clear it
                ' inside ReadComm.
                Connected = False
            End Try

            System.Threading.Thread.Sleep(5)
        Loop
    End Sub

    ' read from the comm channel, return # bytes read
    Private Function ReadComm(ByVal buf() As Byte) As Integer
        Dim iB As Integer = 0

        Try
            Select Case CommType
                Case CommInterface.TCPIP
                    If Not IsNothing(m_tcpClient) Then
                        ' Reading only when DataAvailable keeps the blocking stream Read from
                        ' holding up the write side of the loop.
                        If m_tcpClient.GetStream.DataAvailable Then
                            iB = m_tcpClient.GetStream.Read(buf, 0, buf.Length)
                        End If
                    End If
                Case CommInterface.Serial
                    If Not IsNothing(m_pSerial) Then
                        iB = m_pSerial.ReadCommBlock(buf, buf.Length)
                    End If
            End Select
        Catch
            Connected = False
            Return 0
        End Try

        Return iB
    End Function

    Private Function WriteToComm() As Integer
        Dim tBuf() As Byte

        ' With the queue empty nothing is sent and the function returns 0.
        If GetNextWrite(tBuf) Then
            Select Case CommType
                Case CommInterface.TCPIP
                    'tcp
                    m_tcpClient.GetStream().Write(tBuf, 0, tBuf.Length)
                    Return WriteStatus.SUCCESS

                Case CommInterface.Serial
                    'write
                    Return CInt(m_pSerial.WriteCommBlock(tBuf, Timeout))

            End Select
        End If
    End Function

    'open a connection to the comm
    Private Function OpenComm() As Integer
        Dim ipep As IPEndPoint
        Dim ipLocal As IPAddress

        'return 0 if success, not 0 if failure
        Try
            'close any pre-existing comm
            CloseComm()
            Select Case CommType
                Case CommInterface.TCPIP
                    Dim ipAddress As IPAddress = IPAddress.Parse(IPAddr)

                    ' When LocalIPAddr is set, the local endpoint is bound to that address and to
                    ' the same port number as the remote one.
                    If LocalIPAddr = "" Then
                        'no local binding
                        m_tcpClient = New TcpClient()
                    Else
                        ipLocal = IPAddress.Parse(LocalIPAddr)
                        ipep = New IPEndPoint(ipLocal, IPPort)
                        m_tcpClient = New TcpClient(ipep)
                    End If

                    m_tcpClient.Connect(ipAddress, IPPort)

                Case CommInterface.Serial
                    m_pSerial = New ParSerial
                    With m_pSerial
                        'set serial params
                        If m_pSerial.Open(SerialPort, BaudRate, Databits, Parity, StopBits, LineControl, CTSEnable, CTSOutFlow, DSROutFlow, RTSOnDelay, RTSOffDelay, RTSMode, DTRMode) Then
                        Else
                            Return -1
                        End If
                    End With
            End Select
        Catch
            ' The caller treats any nonzero value as a failed open.
            Return Err().Number
        End Try

        Return CommError.COMMERR_SUCCESS
    End Function

    ' close comm
    Private Sub CloseComm()
        Try
            Select Case CommType
                Case CommInterface.TCPIP
                    If Not IsNothing(m_tcpClient) Then m_tcpClient.Close()
                Case CommInterface.Serial
                    If Not IsNothing(m_pSerial) Then m_pSerial.Close()
            End Select
        Catch
        End Try
        'get rid of reference
        m_tcpClient = Nothing
        m_pSerial = Nothing
        Connected = False
    End Sub

    ''' <summary>
    ''' Example: with DeadTime 30 and the last read 31 s ago, Connected is cleared. Only the flag
    ''' changes; the socket or port is not closed here.
    ''' </summary>
    Private Function CheckDeadTime(ByVal datLast As Date) As Boolean
        'drops the connection if nothing was read within the dead time
        Dim ts As TimeSpan = Now.Subtract(datLast)
        If Connected Then
            If DeadTime > 0 Then
                If ts.TotalSeconds > DeadTime Then
                    Connected = False
                End If
            End If
        End If
    End Function

    Private Function GetNextWrite(ByRef bufOut() As Byte) As Boolean
        Try
            'return next message out
            If m_arrWrites.Count > 0 Then
                bufOut = CType(m_arrWrites.Dequeue(), Byte())
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ' shutdown all active threads
    Private Sub CloseAllThreads()
        'make sure this routine doesn't crash anything
        Try
            ' The worker stops at its next loop check; this does not wait for it to finish.
            m_Running = False
            If Not IsNothing(ActiveThread) Then
            End If
            CloseComm()
        Catch
        Finally
            ActiveThread = Nothing
            m_tcpClient = Nothing
            m_pSerial = Nothing
            GC.Collect()
        End Try
    End Sub
End Class
