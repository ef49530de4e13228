<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents waitLab As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.btnSet = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.pBar = New System.Windows.Forms.ProgressBar
        Me.waitLab = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnSet
        '
        Me.btnSet.BackColor = System.Drawing.SystemColors.Control
        Me.btnSet.Font = New System.Drawing.Font("Tahoma", 36.0!, System.Drawing.FontStyle.Bold)
        Me.btnSet.Location = New System.Drawing.Point(209, 164)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(380, 79)
        Me.btnSet.TabIndex = 3
        Me.btnSet.Text = "Start"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 24.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(4, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(790, 133)
        Me.Label1.Text = "Press ""Start"" to update the system software (CM7) for versions V1.0 to V1.1"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(26, 396)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(747, 52)
        Me.pBar.Visible = False
        '
        'waitLab
        '
        Me.waitLab.Font = New System.Drawing.Font("Tahoma", 36.0!, System.Drawing.FontStyle.Bold)
        Me.waitLab.ForeColor = System.Drawing.Color.Yellow
        Me.waitLab.Location = New System.Drawing.Point(84, 312)
        Me.waitLab.Name = "waitLab"
        Me.waitLab.Size = New System.Drawing.Size(630, 79)
        Me.waitLab.Text = "Please Wait....."
        Me.waitLab.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.waitLab.Visible = False
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(800, 480)
        Me.ControlBox = False
        Me.Controls.Add(Me.waitLab)
        Me.Controls.Add(Me.pBar)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnSet)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub
End Class

#Region "orionReg class"

Public Class Registry

#Region "LocalMachine: RegistryKey"
    ''' <summary>
    ''' Represents the HKEY_LOCAL_MACHINE base key.
    ''' </summary>
    Public Shared ReadOnly LocalMachine As RegistryKey = New RegistryKey(Convert.ToUInt32(2147483650L), "\HKEY_LOCAL_MACHINE", True, True)
#End Region

#Region "CurrentUser: RegistryKey"
    ''' <summary>
    ''' Represents the HKEY_CURRENT_USER base key.
    ''' </summary>
    Public Shared ReadOnly CurrentUser As RegistryKey = New RegistryKey(Convert.ToUInt32(2147483649L), "\HKEY_CURRENT_USER", True, True)
#End Region

End Class

#End Region
