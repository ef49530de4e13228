''' <summary>
''' Sends hex bytes over a ParCommClient link, prints and logs each CommResult and each received
''' block, and stops once as many bytes came back as were sent, or after three seconds.
''' Usage: ParRalriLinExample tcp HOST PORT HEX... | serial N HEX...
''' </summary>
Module Program
    Private WithEvents m_Client As New ParCommClient()
    Private m_Log As New clsDebug("ParRalriLinExample.log")
    Private m_Received As Integer

    Function Main(ByVal args() As String) As Integer
        Dim first As Integer

        If args.Length >= 3 AndAlso args(0) = "tcp" Then
            m_Client.CommType = CommInterface.TCPIP
            m_Client.IPAddr = args(1)
            m_Client.IPPort = CInt(args(2))
            first = 3
        ElseIf args.Length >= 2 AndAlso args(0) = "serial" Then
            m_Client.CommType = CommInterface.Serial
            m_Client.SerialPort = CInt(args(1))
            first = 2
        Else
            Console.WriteLine("usage: ParRalriLinExample tcp HOST PORT HEX... | serial N HEX...")
            Return 2
        End If

        Dim hex As String = String.Join("", args, first, args.Length - first)
        Dim data(hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            data(i) = Convert.ToByte(hex.Substring(2 * i, 2), 16)
        Next

        m_Client.QueueWrite(data)
        m_Client.StartThread()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While m_Received < data.Length AndAlso sw.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(10)
        Loop
        m_Client.StopThread()

        Return If(m_Received >= data.Length, 0, 1)
    End Function

    Private Sub Client_CommResult(ByVal nError As ParCommClient.CommError) Handles m_Client.CommResult
        Report("CommResult " & nError.ToString())
    End Sub

    Private Sub Client_MsgRecieved(ByVal inBuf() As Byte) Handles m_Client.MsgRecieved
        m_Received += inBuf.Length
        Report("Received " & BitConverter.ToString(inBuf).Replace("-", " "))
    End Sub

    Private Sub Report(ByVal line As String)
        Console.WriteLine(line)
        m_Log.Log(line)
    End Sub
End Module
