''' <summary>
''' Presses Start on a real Form1 against a flash (/NorFlash) and stick (/HardDisk) laid out
''' here; MONO_IOMAP=all maps the form's \NorFlash\ and \HardDisk\ onto them.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Both roots are absolute and end in a slash, so every path below is built by plain
    ''' concatenation.
    ''' </summary>
    Private Const Flash As String = "/NorFlash/"
    Private Const Stick As String = "/HardDisk/"
    Private m_Form As nCompass_Updater.Form1
    Private ReadOnly m_Captions As New List(Of String)

    Public Sub New()
        ' Wipes any trees an earlier run left behind; m_Form is still Nothing here, so only the
        ' directories are removed.
        Dispose()
        ' CreateDirectory also makes missing parents, so naming "Sub/Deep" creates "Sub" and
        ' "nk/Orion nCompass" as well.
        For Each d In {Flash & "nk/init", Flash & "nk/Orion nCompass/Old", Flash & "StartUp", Flash & "Desktop", Stick & "nk/Orion nCompass/Sub/Deep"}
            Directory.CreateDirectory(d)
        Next
        For Each f In {"nCompassRun.lnk", "_.exe", "HideTaskbar.exe", "VNC Start.lnk"}
            File.WriteAllText(Flash & "nk/init/" & f, f)
        Next
        ' The stick gets exactly four files under nk (top.txt, app.exe, a.dat, b.dat), which is
        ' the count FileCountTakesEverySubfolderAndTheTopFolder expects.
        For Each f In {Flash & "nk/Orion nCompass/Old/stale.txt", Flash & "StartUp/desktop.ini", Flash & "StartUp/other.lnk",
                       Stick & "nk/top.txt", Stick & "nk/Orion nCompass/app.exe", Stick & "nk/Orion nCompass/Sub/a.dat", Stick & "nk/Orion nCompass/Sub/Deep/b.dat"}
            File.WriteAllText(f, "x")
        Next
        ' The device's file system ignores case, and the form names nk\Init and Startup too.
        Process.Start("ln", "-s init " & Flash & "nk/Init").WaitForExit()
        ' Each link target is relative to the link's own folder, and WaitForExit makes sure both
        ' links exist before the form is built.
        Process.Start("ln", "-s StartUp " & Flash & "Startup").WaitForExit()
        Repower()
    End Sub

    ''' <summary>
    ''' Stands in for a restart by disposing the old form and showing a new one; DoEvents pumps
    ''' pending messages so the new form settles before a test touches it.
    ''' </summary>
    Private Sub Repower()
        If m_Form IsNot Nothing Then m_Form.Dispose()
        m_Form = New nCompass_Updater.Form1()
        m_Form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Form IsNot Nothing Then m_Form.Dispose()
        For Each d In {Flash, Stick}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
    End Sub

    ''' <summary>
    ''' This looks up a top-level control by name and gives Nothing for a name not found there.
    ''' </summary>
    Private Function Ctl(ByVal name As String) As Control
        Return m_Form.Controls(name)
    End Function

    ''' <summary>Clicks Start; every message box it opens is read and closed by a timer.</summary>
    Private Sub PressStart()
        ' Tick only runs while messages are pumped, as they are while a message box is open during
        ' PerformClick. Each tick closes at most one extra form, so m_Captions records the boxes
        ' in the order they appeared.
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If f IsNot m_Form Then
                                            m_Captions.Add(f.Text)
                                            f.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        closer.Start()
        CType(Ctl("btnSet"), Button).PerformClick()
        ' The timer is stopped once the click returns, so it cannot close a form later in the
        ' test.
        closer.Stop()
    End Sub

    Private Function Names(ByVal dir As String) As String()
        Dim list = Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).ToArray()
        ' The sort is ordinal, so capitals come first: "HideTaskbar.exe" ('H' is 72) comes before
        ' "desktop.ini" ('d' is 100).
        Array.Sort(list, StringComparer.Ordinal)
        Return list
    End Function

    <Fact>
    Public Sub StartReplacesFlashTreeAndResetsStartUp()
        PressStart()

        Assert.Equal({"Repower nCompass"}, m_Captions)
        Assert.False(Directory.Exists(Flash & "nk/Orion nCompass/Old"))
        Assert.True(File.Exists(Flash & "nk/Orion nCompass/app.exe"))
        Assert.True(File.Exists(Flash & "nk/Orion nCompass/Sub/Deep/b.dat"))
        ' StartUp keeps desktop.ini, gains two files from nk/init and loses other.lnk.
        Assert.Equal({"HideTaskbar.exe", "desktop.ini", "nCompassRun.lnk"}, Names(Flash & "StartUp"))
        Assert.Equal({"_.exe"}, Names(Flash & "Desktop"))
        Assert.False(Ctl("btnSet").Enabled)
        Assert.False(Ctl("pBar").Visible)
        Assert.False(Ctl("waitLab").Visible)
    End Sub

    <Fact>
    Public Sub VncLinkIsParkedThenRestoredOnNextPress()
        File.WriteAllText(Flash & "StartUp/VNC Start.lnk", "x")

        ' With the VNC link in StartUp, the first press only shows "VNC Enabled", writes a marker
        ' and empties StartUp apart from desktop.ini, leaving the Old folder on the flash
        ' untouched.
        PressStart()
        Assert.Equal({"VNC Enabled"}, m_Captions)
        Assert.True(File.Exists(Flash & "vncActive.txt"))
        Assert.Equal({"desktop.ini"}, Names(Flash & "StartUp"))
        Assert.True(File.Exists(Flash & "nk/Orion nCompass/Old/stale.txt"))
        Assert.False(Ctl("btnSet").Enabled)

        ' m_Captions keeps growing across both presses, which is why only the last caption is
        ' checked.
        Repower()
        PressStart()
        Assert.Equal("Repower nCompass", m_Captions.Last())
        Assert.Contains("VNC Start.lnk", Names(Flash & "StartUp"))
        Assert.False(File.Exists(Flash & "vncActive.txt"))
    End Sub

    <Fact>
    Public Sub StickWithoutRuntimeGivesSetupErrorAndReenablesStart()
        ' With no runtime folder on the stick, the press shows "Setup" and Start stays usable.
        Directory.Delete(Stick & "nk/Orion nCompass", True)

        PressStart()

        Assert.Equal({"Setup"}, m_Captions)
        Assert.True(Ctl("btnSet").Enabled)
        Assert.False(Ctl("pBar").Visible)
        Assert.True(File.Exists(Flash & "nk/Orion nCompass/Old/stale.txt"))
    End Sub

    <Fact>
    Public Sub FileCountTakesEverySubfolderAndTheTopFolder()
        m_Form.getFileNumInDirectories("\HardDisk\nk")

        ' f_numFiles is private, so it is read by reflection after the count has run.
        Dim count = GetType(nCompass_Updater.Form1).GetField("f_numFiles", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(4, CInt(count.GetValue(m_Form)))
    End Sub
End Class
