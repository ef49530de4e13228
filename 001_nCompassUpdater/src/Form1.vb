''' <summary>
''' Updates the unit by copying an application tree from removable media (\HardDisk\nk) into flash
''' (\NorFlash\nk) and then rebuilding the StartUp and Desktop items. The button handler counts the
''' source files to size the progress bar, then calls removeVNC, which empties StartUp and writes a
''' flag file if the "VNC Start.lnk" shortcut was there; in that case setup stops and asks for a
''' repower. On the next run StartUp no longer holds that shortcut, so setup continues, and the flag
''' file tells it to put the shortcut back and then delete the flag. CopyDirectory copies
''' recursively and advances the progress counter f_progBarCnt, which the handler resets before the
''' copy.
''' </summary>
Public Class Form1

#Region "Global Var and Const"
    ''' <summary>
    ''' Number of files anywhere under \HardDisk\nk, set by getFileNumInDirectories; if counting
    ''' fails it keeps whatever partial total was reached.
    ''' </summary>
    Dim f_numFiles As Integer

    ''' <summary>
    ''' Progress position shared with CopyDirectory, which advances it once for each file copied.
    ''' </summary>
    Dim f_progBarCnt As Integer

    ''' <summary>
    ''' Both roots end in a backslash, so relative paths are appended by plain concatenation.
    ''' </summary>
    Private Const C_ceDir As String = "\NorFlash\"
    Private Const C_usbMedia As String = "\HardDisk\"
#End Region

    Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Private Sub btnSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSet.Click
        Try
            pBar.Minimum = 0
            pBar.Value = 0
            pBar.Visible = True
            waitLab.Visible = True
            btnSet.Enabled = False
            waitLab.Text = "Please wait..."

            ' Lets the label and bar repaint before the long blocking file work starts.
            Application.DoEvents()

            getFileNumInDirectories(C_usbMedia & "nk")
            ' The extra 1 keeps the maximum above zero: with no files found it becomes 1, and 40
            ' files give 41.
            pBar.Maximum = f_numFiles + 1
            f_progBarCnt = 0

            'remove any startup item actions or desktop icons
            If Me.removeVNC() Then
                ' Leaves the button disabled and the bar shown, so setup can't run again until the
                ' unit is repowered.
                MsgBox("VNC is active and must be auto-disabled! Please repower unit and run setup again to continue.", vbExclamation + vbOKOnly, "VNC Enabled")
                Exit Sub
            End If

            'Does file exist in norFlash?
            Dim blnVNCChk As Boolean = False
            ' Reads the flag left by a previous run's removeVNC before the flag is deleted further
            ' down.
            If System.IO.File.Exists(C_ceDir & "vncActive.txt") Then
                blnVNCChk = True
            End If
            If System.IO.Directory.Exists(C_ceDir & "nk\Orion nCompass") AndAlso System.IO.Directory.Exists(C_usbMedia & "nk\Orion nCompass") Then
                ' Removing the old tree first keeps files dropped from the new version from
                ' lingering in flash; it stays when the stick has no new tree to copy.
                System.IO.Directory.Delete(C_ceDir & "nk\Orion nCompass", True)
            End If
            ' CopyDirectory throws if the source tree is missing; the Catch below handles that.
            CopyDirectory(C_usbMedia & "nk\Orion nCompass", C_ceDir & "nk\Orion nCompass", True)

            'Reset Startup Folder:
            If blnVNCChk = True Then
                ' Restores the shortcut that removeVNC deleted on the previous run.
                System.IO.File.Copy(C_ceDir & "nk\Init\VNC Start.lnk", C_ceDir & "Startup\" & "VNC Start.lnk", True)
            End If
            System.IO.File.Copy(C_ceDir & "nk\init\nCompassRun.lnk", C_ceDir & "StartUp\nCompassRun.lnk", True)
            ' Removing the flag stops later runs from restoring the shortcut again.
            If System.IO.File.Exists(C_ceDir & "vncActive.txt") = True Then
                System.IO.File.Delete(C_ceDir & "vncActive.txt")
            End If

            'Reset Desktop icons/links:
            System.IO.File.Copy(C_ceDir & "nk\init\_.exe", C_ceDir & "Desktop\" & "_.exe", True)
            'Reset autoLaunch
            System.IO.File.Copy(C_ceDir & "nk\init\HideTaskbar.exe", C_ceDir & "StartUp\HideTaskbar.exe", True)

            waitLab.Visible = False
            pBar.Visible = False
            MsgBox("Update Complete! Please Re-power unit to startup nCompass runtime.", vbInformation + vbOKOnly, "Repower nCompass")

        Catch ex As Exception
            btnSet.Enabled = True
            pBar.Visible = False
            waitLab.Visible = False
            ' Clears StartUp again, and writes the flag if the shortcut had already been put back
            ' before the failure.
            removeVNC()
            MsgBox("Error during setup. A program could be running in memory. Please re-power unit and try again.", vbCritical + vbOKOnly, "Setup")
        End Try
    End Sub

#Region "Remove VNC Function"

    ''-------------------------------------------------------------------------------------------------------
    ''   removeVNC
    ''-------------------------------------------------------------------------------------------------------
    Private Function removeVNC() As Boolean
        Dim fileList As String()
        Dim fileName As String
        Dim tmpStream As System.IO.StreamWriter = Nothing
        ' Ends up True only when the shortcut was found in StartUp.
        Dim blnVNC As Boolean = False

        Try
            ' The flag is written before StartUp is cleared so the state survives the repower.
            If System.IO.File.Exists(C_ceDir & "StartUp\" & "VNC Start.lnk") Then
                'write a vnc flag when unit is powered back up
                tmpStream = New System.IO.StreamWriter(C_ceDir & "vncActive.txt")
                tmpStream.WriteLine("True")
                tmpStream.Close()
                tmpStream = Nothing

                blnVNC = True
            End If
            'delete the files
            fileList = System.IO.Directory.GetFiles(C_ceDir & "StartUp\")
            For Each fileName In fileList
                ' Every other StartUp file is deleted, including the shortcuts the handler
                ' recopies afterwards.
                If Not (System.IO.Path.GetFileName(fileName) = "desktop.ini") Then
                    System.IO.File.Delete(fileName)
                End If
            Next

            Return blnVNC
        Catch ex As Exception
            ' Any failure returns the flag as set so far; deletions already done are not undone.
            Return blnVNC
        End Try
    End Function
#End Region

#Region "Copy Directory Function"

    ''-------------------------------------------------------------------------------------------------------
    ''   Copy an entire directory
    ''-------------------------------------------------------------------------------------------------------
    Public Sub CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False)
        Dim SourceDir As New System.IO.DirectoryInfo(SourcePath)
        Dim DestDir As New System.IO.DirectoryInfo(DestPath)
        Dim SourceFile As System.IO.FileInfo
        Dim SourceSubDir As System.IO.DirectoryInfo

        If SourceDir.Exists = False Then
            Throw New System.IO.DirectoryNotFoundException("Source directory does not exist: " & SourceDir.FullName)
        End If

        ' Only the final folder is created, so its parent must already exist.
        If DestDir.Parent.Exists = False Then
            Throw New System.IO.DirectoryNotFoundException("Destination directory does not exist: " & DestDir.Parent.FullName)
        End If

        If DestDir.Exists = False Then
            DestDir.Create()
        End If

        For Each SourceFile In SourceDir.GetFiles
            ' Progress advances only in overwrite mode.
            If Overwrite = True Then
                SourceFile.CopyTo(System.IO.Path.Combine(DestDir.FullName, SourceFile.Name), True)

                f_progBarCnt = f_progBarCnt + 1

                ' Raises the maximum so the value never goes past it; a count of 42 against a
                ' maximum of 41 sets the maximum to 42.
                If f_progBarCnt >= pBar.Maximum Then
                    pBar.Maximum = f_progBarCnt
                End If

                pBar.Value = f_progBarCnt
            Else
                ' Without overwrite, files that already exist are left as they are.
                If System.IO.File.Exists(System.IO.Path.Combine(DestDir.FullName, SourceFile.Name)) = False Then
                    SourceFile.CopyTo(System.IO.Path.Combine(DestDir.FullName, SourceFile.Name), False)
                End If
            End If
        Next

        ' Subfolders are handled after the files, depth first, and each passes on the same
        ' Overwrite setting.
        For Each SourceSubDir In SourceDir.GetDirectories
            CopyDirectory(SourceSubDir.FullName, System.IO.Path.Combine(DestDir.FullName, SourceSubDir.Name), Overwrite)
        Next
    End Sub
#End Region

#Region "Files in Directories"

    Public Sub getFileNumInDirectories(ByVal sourcePath As String)
        Dim dList As New ArrayList
        Dim i As Integer

        Try
            f_numFiles = 0

            GetDirectories(sourcePath, dList)

            ' For an empty list UBound gives -1, so the loop does not run.
            Dim vArray As Object() = dList.ToArray

            For i = 0 To UBound(vArray)
                f_numFiles = f_numFiles + System.IO.Directory.GetFiles(vArray(i)).Length
            Next

            ' GetDirectories lists only descendants, so top-level files are added here.
            f_numFiles = f_numFiles + System.IO.Directory.GetFiles(sourcePath).Length

        Catch ex As Exception
            MsgBox("Error during getFileNumInDirectories. Please contact factory.", vbCritical + vbOKOnly, "Setup")
        End Try
    End Sub

    Public Sub GetDirectories(ByVal StartPath As String, ByRef DirectoryList As ArrayList)
        ' This call sits outside the Try, so a failure inside a nested call is caught by its
        ' caller's handler, which then skips the remaining sibling folders.
        Dim dList() As String = System.IO.Directory.GetDirectories(StartPath)
        Dim strDir As String

        Try
            ' Builds the list in pre-order into the caller's shared ArrayList.
            DirectoryList.AddRange(dList)

            For Each strDir In dList
                GetDirectories(strDir, DirectoryList)
            Next
        Catch ex As Exception
            MsgBox("Error during GetDirectories. Please contact factory.", vbCritical + vbOKOnly, "Setup")
        End Try
    End Sub

#End Region

    Private Shared Function UnicodeStringToBytes(ByVal str As String) As Byte()
        ' Uses ASCII encoding, one byte per character.
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function

    Private Shared Function BytesToUnicodeString(ByVal bytes As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(bytes, 0, bytes.Length)
    End Function

End Class
