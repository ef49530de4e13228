' Sends log text to a TextBox, a file, or both, depending on which constructor was used. Each file
' write is UTF-8 encoded and flushed at once.
Imports System
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class clsDebug
    Private textBox As TextBox
    Private str1 As String
    Private fs As System.IO.FileStream

    Public Sub New()
    End Sub
    Public Sub New(ByRef t As TextBox)
        Me.textBox = t
        Me.textBox.Text = ""
    End Sub
    ''' <summary>
    ''' An existing file is deleted so each run starts empty. If creation fails, fs stays Nothing,
    ''' and every later AddText throws inside Log's Try and is ignored.
    ''' </summary>
    Public Sub New(ByVal Path As String)
        Try
            If File.Exists(Path) Then
                File.Delete(Path)
            End If
            fs = File.Create(Path)
        Catch
        End Try
    End Sub

    Public Sub Log(ByVal str1 As String)
        Try
            If Not IsNothing(textBox) Then textBox.AppendText(str1 + vbCrLf)
            AddText(fs, str1 + vbCrLf)
        Catch
        End Try
    End Sub

    Public Sub LogWOLine(ByVal str1 As String)
        Try
            If Not IsNothing(textBox) Then textBox.AppendText(str1)
            AddText(fs, str1)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Clear()
        Try
            textBox.Text = ""
        Catch
        End Try
    End Sub

    Private Shared Sub AddText(ByVal fs As FileStream, ByVal value As String)
        ' GetBytes does not emit the encoder's byte-order mark, so the file holds only the logged
        ' text.
        Dim info As Byte() = New UTF8Encoding(True).GetBytes(value)
        fs.Write(info, 0, info.Length)
        fs.Flush()
    End Sub
End Class
