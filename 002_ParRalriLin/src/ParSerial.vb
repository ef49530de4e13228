''' <summary>
''' The serial port under ParCommClient, port n being COMn. Parity, StopBits, RTSMode and DTRMode
''' take the numbering of the enums in SerialSettings.
''' </summary>
Friend Class ParSerial
    ' Modem line bits returned by CheckLineStatus
    Private Const LINE_CTS As Integer = &H10
    Private Const LINE_DSR As Integer = &H20
    Private Const LINE_CD As Integer = &H80

    Private m_Port As SerialPort
    Private m_CTSEnable As Boolean
    Private m_DSROutFlow As Boolean
    Private m_RTSToggle As Boolean
    Private m_RTSOnDelay As Integer
    Private m_RTSOffDelay As Integer

    ''' <summary>
    ''' LineControl has no counterpart in System.IO.Ports and is not used. DTR handshaking has
    ''' none either, so dtrHandshake holds DTR on.
    ''' </summary>
    Public Function Open(ByVal SerialPort As Integer, ByVal BaudRate As Integer, ByVal Databits As Integer, ByVal Parity As Integer, ByVal StopBits As Integer, ByVal LineControl As Boolean, ByVal CTSEnable As Boolean, ByVal CTSOutFlow As Integer, ByVal DSROutFlow As Integer, ByVal RTSOnDelay As Integer, ByVal RTSOffDelay As Integer, ByVal RTSMode As Integer, ByVal DTRMode As Integer) As Boolean
        Try
            m_Port = New SerialPort("COM" & SerialPort, BaudRate)
            m_Port.DataBits = Databits

            Select Case Parity
                Case SerialSettings.Parity.parityOdd : m_Port.Parity = IO.Ports.Parity.Odd
                Case SerialSettings.Parity.parityEven : m_Port.Parity = IO.Ports.Parity.Even
                Case SerialSettings.Parity.parityMark : m_Port.Parity = IO.Ports.Parity.Mark
                Case SerialSettings.Parity.paritySpace : m_Port.Parity = IO.Ports.Parity.Space
                Case Else : m_Port.Parity = IO.Ports.Parity.None
            End Select

            Select Case StopBits
                Case SerialSettings.StopBits.stopBits1_5 : m_Port.StopBits = IO.Ports.StopBits.OnePointFive
                Case SerialSettings.StopBits.stopBits2 : m_Port.StopBits = IO.Ports.StopBits.Two
                Case Else : m_Port.StopBits = IO.Ports.StopBits.One
            End Select

            ' RTS handshaking also holds output while CTS is off, which is what CTSOutFlow asks.
            If RTSMode = SerialSettings.RTSMode.rtsHandshake OrElse CTSOutFlow <> 0 Then
                m_Port.Handshake = Handshake.RequestToSend
            Else
                m_Port.RtsEnable = (RTSMode = SerialSettings.RTSMode.rtsEnable)
                m_RTSToggle = (RTSMode = SerialSettings.RTSMode.rtsToggle)
            End If
            m_Port.DtrEnable = (DTRMode <> SerialSettings.DTRMode.dtrDisable)

            m_CTSEnable = CTSEnable
            m_DSROutFlow = (DSROutFlow <> 0)
            m_RTSOnDelay = RTSOnDelay
            m_RTSOffDelay = RTSOffDelay

            m_Port.Open()
            Return m_Port.IsOpen
        Catch
            Return False
        End Try
    End Function

    Public Sub Close()
        If Not IsNothing(m_Port) Then m_Port.Close()
    End Sub

    ''' <summary>
    ''' Takes what has already arrived, up to Length bytes, without waiting; returns the count.
    ''' </summary>
    Public Function ReadCommBlock(ByVal buf() As Byte, ByVal Length As Integer) As Integer
        Dim iBytes As Integer = Math.Min(m_Port.BytesToRead, Length)

        If iBytes > 0 Then
            Return m_Port.Read(buf, 0, iBytes)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Timeout is in milliseconds; 0 or less lets the write wait as long as it takes.
    ''' </summary>
    Public Function WriteCommBlock(ByVal buf() As Byte, ByVal Timeout As Integer) As WriteStatus
        Try
            If m_CTSEnable AndAlso Not WaitForLine(LINE_CTS, Timeout) Then Return WriteStatus.CTSTIMEOUT
            ' Output waits for DSR as it would with DSR flow control.
            If m_DSROutFlow AndAlso Not WaitForLine(LINE_DSR, Timeout) Then Return WriteStatus.TIMEOUT

            If Timeout > 0 Then
                m_Port.WriteTimeout = Timeout
            Else
                m_Port.WriteTimeout = SerialPort.InfiniteTimeout
            End If

            If m_RTSToggle Then
                m_Port.RtsEnable = True
                Threading.Thread.Sleep(m_RTSOnDelay)
            End If
            Try
                m_Port.Write(buf, 0, buf.Length)
                If m_RTSToggle Then Threading.Thread.Sleep(m_RTSOffDelay)
            Finally
                If m_RTSToggle Then m_Port.RtsEnable = False
            End Try

            Return WriteStatus.SUCCESS
        Catch ex As TimeoutException
            Return WriteStatus.TIMEOUT
        Catch
            Return WriteStatus.WRITEFAIL
        End Try
    End Function

    ''' <summary>
    ''' CTS, DSR, ring and CD as bits &amp;H10, &amp;H20, &amp;H40 and &amp;H80. System.IO.Ports gives no
    ''' ring state, so &amp;H40 stays clear.
    ''' </summary>
    Public Function CheckLineStatus() As Integer
        Dim iStatus As Integer = 0

        If m_Port.CtsHolding Then iStatus = iStatus Or LINE_CTS
        If m_Port.DsrHolding Then iStatus = iStatus Or LINE_DSR
        If m_Port.CDHolding Then iStatus = iStatus Or LINE_CD
        Return iStatus
    End Function

    Private Function WaitForLine(ByVal Line As Integer, ByVal Timeout As Integer) As Boolean
        Dim datEnd As Date = Now.AddMilliseconds(Timeout)

        Do While (CheckLineStatus() And Line) = 0
            If Now >= datEnd Then Return False
            Threading.Thread.Sleep(1)
        Loop
        Return True
    End Function
End Class
