<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCapture
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormCapture))
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.btnRecord = New System.Windows.Forms.Button()
        Me.cbxVideoDevices = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbxAudioDevices = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbxResolutions = New System.Windows.Forms.ComboBox()
        Me.cbxFrameRate = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnStop2 = New System.Windows.Forms.Button()
        Me.cbxFrameRate2 = New System.Windows.Forms.ComboBox()
        Me.cbxResolutions2 = New System.Windows.Forms.ComboBox()
        Me.cbxAudioDevices2 = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cbxVideoDevices2 = New System.Windows.Forms.ComboBox()
        Me.btnRecord2 = New System.Windows.Forms.Button()
        Me.btnPlay2 = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblRecording = New System.Windows.Forms.Label()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.lblTime2 = New System.Windows.Forms.Label()
        Me.lblRecording2 = New System.Windows.Forms.Label()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnPlay
        '
        Me.btnPlay.BackgroundImage = My.Resources.Resources.playIcon
        Me.btnPlay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnPlay.Location = New System.Drawing.Point(230, 156)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(40, 40)
        Me.btnPlay.TabIndex = 0
        Me.btnPlay.UseVisualStyleBackColor = True
        '
        'btnRecord
        '
        Me.btnRecord.BackgroundImage = My.Resources.Resources.recordIcon
        Me.btnRecord.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnRecord.Location = New System.Drawing.Point(322, 156)
        Me.btnRecord.Name = "btnRecord"
        Me.btnRecord.Size = New System.Drawing.Size(40, 40)
        Me.btnRecord.TabIndex = 1
        Me.btnRecord.UseVisualStyleBackColor = True
        '
        'cbxVideoDevices
        '
        Me.cbxVideoDevices.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxVideoDevices.FormattingEnabled = True
        Me.cbxVideoDevices.Location = New System.Drawing.Point(184, 48)
        Me.cbxVideoDevices.Name = "cbxVideoDevices"
        Me.cbxVideoDevices.Size = New System.Drawing.Size(178, 21)
        Me.cbxVideoDevices.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(241, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Video #1"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(95, 132)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Audio Device"
        '
        'cbxAudioDevices
        '
        Me.cbxAudioDevices.FormattingEnabled = True
        Me.cbxAudioDevices.Location = New System.Drawing.Point(184, 129)
        Me.cbxAudioDevices.Name = "cbxAudioDevices"
        Me.cbxAudioDevices.Size = New System.Drawing.Size(178, 21)
        Me.cbxAudioDevices.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(95, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(67, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Resolution"
        '
        'cbxResolutions
        '
        Me.cbxResolutions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxResolutions.FormattingEnabled = True
        Me.cbxResolutions.Location = New System.Drawing.Point(184, 75)
        Me.cbxResolutions.Name = "cbxResolutions"
        Me.cbxResolutions.Size = New System.Drawing.Size(178, 21)
        Me.cbxResolutions.TabIndex = 8
        '
        'cbxFrameRate
        '
        Me.cbxFrameRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxFrameRate.FormattingEnabled = True
        Me.cbxFrameRate.Location = New System.Drawing.Point(184, 102)
        Me.cbxFrameRate.Name = "cbxFrameRate"
        Me.cbxFrameRate.Size = New System.Drawing.Size(178, 21)
        Me.cbxFrameRate.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(95, 105)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Frame rate"
        '
        'btnRefresh
        '
        Me.btnRefresh.BackgroundImage = My.Resources.Resources.reloadIcon
        Me.btnRefresh.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnRefresh.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.btnRefresh.Location = New System.Drawing.Point(18, 67)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(60, 60)
        Me.btnRefresh.TabIndex = 11
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.BackgroundImage = My.Resources.Resources.stopIcon
        Me.btnStop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnStop.Location = New System.Drawing.Point(276, 156)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(40, 40)
        Me.btnStop.TabIndex = 13
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 50
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 263)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(574, 22)
        Me.StatusStrip1.TabIndex = 14
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.SystemColors.Control
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(574, 24)
        Me.MenuStrip1.TabIndex = 15
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(92, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'btnStop2
        '
        Me.btnStop2.BackgroundImage = My.Resources.Resources.stopIcon
        Me.btnStop2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnStop2.Location = New System.Drawing.Point(465, 156)
        Me.btnStop2.Name = "btnStop2"
        Me.btnStop2.Size = New System.Drawing.Size(40, 40)
        Me.btnStop2.TabIndex = 27
        Me.btnStop2.UseVisualStyleBackColor = True
        '
        'cbxFrameRate2
        '
        Me.cbxFrameRate2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxFrameRate2.FormattingEnabled = True
        Me.cbxFrameRate2.Location = New System.Drawing.Point(373, 102)
        Me.cbxFrameRate2.Name = "cbxFrameRate2"
        Me.cbxFrameRate2.Size = New System.Drawing.Size(178, 21)
        Me.cbxFrameRate2.TabIndex = 25
        '
        'cbxResolutions2
        '
        Me.cbxResolutions2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxResolutions2.FormattingEnabled = True
        Me.cbxResolutions2.Location = New System.Drawing.Point(373, 75)
        Me.cbxResolutions2.Name = "cbxResolutions2"
        Me.cbxResolutions2.Size = New System.Drawing.Size(178, 21)
        Me.cbxResolutions2.TabIndex = 23
        '
        'cbxAudioDevices2
        '
        Me.cbxAudioDevices2.FormattingEnabled = True
        Me.cbxAudioDevices2.Location = New System.Drawing.Point(373, 129)
        Me.cbxAudioDevices2.Name = "cbxAudioDevices2"
        Me.cbxAudioDevices2.Size = New System.Drawing.Size(178, 21)
        Me.cbxAudioDevices2.TabIndex = 21
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(429, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(58, 13)
        Me.Label8.TabIndex = 19
        Me.Label8.Text = "Video #2"
        '
        'cbxVideoDevices2
        '
        Me.cbxVideoDevices2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxVideoDevices2.FormattingEnabled = True
        Me.cbxVideoDevices2.Location = New System.Drawing.Point(373, 48)
        Me.cbxVideoDevices2.Name = "cbxVideoDevices2"
        Me.cbxVideoDevices2.Size = New System.Drawing.Size(178, 21)
        Me.cbxVideoDevices2.TabIndex = 18
        '
        'btnRecord2
        '
        Me.btnRecord2.BackgroundImage = My.Resources.Resources.recordIcon
        Me.btnRecord2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnRecord2.Location = New System.Drawing.Point(511, 156)
        Me.btnRecord2.Name = "btnRecord2"
        Me.btnRecord2.Size = New System.Drawing.Size(40, 40)
        Me.btnRecord2.TabIndex = 17
        Me.btnRecord2.UseVisualStyleBackColor = True
        '
        'btnPlay2
        '
        Me.btnPlay2.BackgroundImage = My.Resources.Resources.playIcon
        Me.btnPlay2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnPlay2.Location = New System.Drawing.Point(419, 156)
        Me.btnPlay2.Name = "btnPlay2"
        Me.btnPlay2.Size = New System.Drawing.Size(40, 40)
        Me.btnPlay2.TabIndex = 16
        Me.btnPlay2.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(95, 51)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(39, 13)
        Me.Label5.TabIndex = 28
        Me.Label5.Text = "Video"
        '
        'lblRecording
        '
        Me.lblRecording.AutoSize = True
        Me.lblRecording.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRecording.Location = New System.Drawing.Point(181, 211)
        Me.lblRecording.Name = "lblRecording"
        Me.lblRecording.Size = New System.Drawing.Size(65, 13)
        Me.lblRecording.TabIndex = 29
        Me.lblRecording.Text = "Recording"
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTime.Location = New System.Drawing.Point(181, 229)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(30, 13)
        Me.lblTime.TabIndex = 30
        Me.lblTime.Text = "Time"
        '
        'lblTime2
        '
        Me.lblTime2.AutoSize = True
        Me.lblTime2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTime2.Location = New System.Drawing.Point(370, 229)
        Me.lblTime2.Name = "lblTime2"
        Me.lblTime2.Size = New System.Drawing.Size(30, 13)
        Me.lblTime2.TabIndex = 32
        Me.lblTime2.Text = "Time"
        '
        'lblRecording2
        '
        Me.lblRecording2.AutoSize = True
        Me.lblRecording2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRecording2.Location = New System.Drawing.Point(370, 211)
        Me.lblRecording2.Name = "lblRecording2"
        Me.lblRecording2.Size = New System.Drawing.Size(65, 13)
        Me.lblRecording2.TabIndex = 31
        Me.lblRecording2.Text = "Recording"
        '
        'FormCapture
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(574, 285)
        Me.Controls.Add(Me.lblTime2)
        Me.Controls.Add(Me.lblRecording2)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.lblRecording)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnStop2)
        Me.Controls.Add(Me.cbxFrameRate2)
        Me.Controls.Add(Me.cbxResolutions2)
        Me.Controls.Add(Me.cbxAudioDevices2)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.cbxVideoDevices2)
        Me.Controls.Add(Me.btnRecord2)
        Me.Controls.Add(Me.btnPlay2)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.cbxFrameRate)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cbxResolutions)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbxAudioDevices)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbxVideoDevices)
        Me.Controls.Add(Me.btnRecord)
        Me.Controls.Add(Me.btnPlay)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormCapture"
        Me.Text = "SYRILIA Simple Capture"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnPlay As Button
    Friend WithEvents btnRecord As Button
    Friend WithEvents cbxVideoDevices As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cbxAudioDevices As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cbxResolutions As ComboBox
    Friend WithEvents cbxFrameRate As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents btnRefresh As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents btnStop2 As Button
    Friend WithEvents cbxFrameRate2 As ComboBox
    Friend WithEvents cbxResolutions2 As ComboBox
    Friend WithEvents cbxAudioDevices2 As ComboBox
    Friend WithEvents Label8 As Label
    Friend WithEvents cbxVideoDevices2 As ComboBox
    Friend WithEvents btnRecord2 As Button
    Friend WithEvents btnPlay2 As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents lblRecording As Label
    Friend WithEvents lblTime As Label
    Friend WithEvents lblTime2 As Label
    Friend WithEvents lblRecording2 As Label
End Class
