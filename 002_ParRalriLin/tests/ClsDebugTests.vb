Public Class ClsDebugTests
    ' clsDebug never closes its FileStream: the instance lives only on a thread that ends, so that
    ' Mono's stack scan cannot keep it, and is then finalized.
    Private Shared Sub WriteLog(ByVal path As String)
        Dim log As New clsDebug(path)
        log.Log("Zähler 1")
        log.LogWOLine("ende")
    End Sub

    <Fact>
    Public Sub LogReplacesTheFileAndWritesUtf8Lines()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "clsDebugTest.log")
        File.WriteAllText(path, "an older and longer log")

        Dim writer As New Thread(Sub() WriteLog(path))
        writer.Start()
        writer.Join()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Assert.Equal(Text.Encoding.UTF8.GetBytes("Zähler 1" & vbCrLf & "ende"), File.ReadAllBytes(path))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub LoggerOnATextBoxShowsEachMessage()
        Dim box As New TextBox With {.Text = "earlier"}
        Dim log As New clsDebug(box)

        log.Log("Zähler 1")
        log.LogWOLine("ende")

        Assert.Equal("Zähler 1" & vbCrLf & "ende", box.Text)
    End Sub
End Class
