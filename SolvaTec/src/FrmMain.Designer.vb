<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.lblVideoInputDetection = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.lblFX3Version = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.lblFPGAVersion = New System.Windows.Forms.Label()
        Me.lblEDIDVersion = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnGetInfo = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkTechnologyFluid = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cbxPatternEnabled = New System.Windows.Forms.CheckBox()
        Me.cbxPatternColorSwapping = New System.Windows.Forms.CheckBox()
        Me.rbtnPattern720 = New System.Windows.Forms.RadioButton()
        Me.cbxPatternRotating = New System.Windows.Forms.CheckBox()
        Me.rbtnPattern1080 = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblDeviceDetected = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblProduct = New System.Windows.Forms.Label()
        Me.GroupBox14.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblVideoInputDetection
        '
        Me.lblVideoInputDetection.AutoSize = True
        Me.lblVideoInputDetection.Location = New System.Drawing.Point(193, 26)
        Me.lblVideoInputDetection.Name = "lblVideoInputDetection"
        Me.lblVideoInputDetection.Size = New System.Drawing.Size(108, 13)
        Me.lblVideoInputDetection.TabIndex = 35
        Me.lblVideoInputDetection.Text = "Device Not Detected"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(9, 26)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(64, 13)
        Me.Label20.TabIndex = 34
        Me.Label20.Text = "Video Input:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(82, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Device :"
        '
        'GroupBox14
        '
        Me.GroupBox14.Controls.Add(Me.TableLayoutPanel1)
        Me.GroupBox14.Location = New System.Drawing.Point(7, 303)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(381, 75)
        Me.GroupBox14.TabIndex = 31
        Me.GroupBox14.TabStop = False
        Me.GroupBox14.Text = "Device Version"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label22, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label16, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblFX3Version, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label18, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblFPGAVersion, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblEDIDVersion, 1, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(375, 56)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(3, 36)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(74, 13)
        Me.Label22.TabIndex = 6
        Me.Label22.Text = "EDID Version:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(3, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(123, 13)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "USB3 Controller Version:"
        '
        'lblFX3Version
        '
        Me.lblFX3Version.AutoSize = True
        Me.lblFX3Version.Location = New System.Drawing.Point(190, 0)
        Me.lblFX3Version.Name = "lblFX3Version"
        Me.lblFX3Version.Size = New System.Drawing.Size(108, 13)
        Me.lblFX3Version.TabIndex = 0
        Me.lblFX3Version.Text = "Device Not Detected"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(3, 18)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(125, 13)
        Me.Label18.TabIndex = 2
        Me.Label18.Text = "Video Processor Version:"
        '
        'lblFPGAVersion
        '
        Me.lblFPGAVersion.AutoSize = True
        Me.lblFPGAVersion.Location = New System.Drawing.Point(190, 18)
        Me.lblFPGAVersion.Name = "lblFPGAVersion"
        Me.lblFPGAVersion.Size = New System.Drawing.Size(108, 13)
        Me.lblFPGAVersion.TabIndex = 3
        Me.lblFPGAVersion.Text = "Device Not Detected"
        '
        'lblEDIDVersion
        '
        Me.lblEDIDVersion.AutoSize = True
        Me.lblEDIDVersion.Location = New System.Drawing.Point(190, 36)
        Me.lblEDIDVersion.Name = "lblEDIDVersion"
        Me.lblEDIDVersion.Size = New System.Drawing.Size(108, 13)
        Me.lblEDIDVersion.TabIndex = 5
        Me.lblEDIDVersion.Text = "Device Not Detected"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnGetInfo)
        Me.GroupBox1.Controls.Add(Me.GroupBox4)
        Me.GroupBox1.Controls.Add(Me.GroupBox3)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 107)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(378, 190)
        Me.GroupBox1.TabIndex = 36
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Settings"
        '
        'btnGetInfo
        '
        Me.btnGetInfo.Location = New System.Drawing.Point(225, 161)
        Me.btnGetInfo.Name = "btnGetInfo"
        Me.btnGetInfo.Size = New System.Drawing.Size(146, 23)
        Me.btnGetInfo.TabIndex = 8
        Me.btnGetInfo.Text = "Get System Information"
        Me.btnGetInfo.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkTechnologyFluid)
        Me.GroupBox4.Location = New System.Drawing.Point(15, 19)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(200, 50)
        Me.GroupBox4.TabIndex = 7
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Fluid Technology"
        '
        'chkTechnologyFluid
        '
        Me.chkTechnologyFluid.AutoSize = True
        Me.chkTechnologyFluid.Checked = True
        Me.chkTechnologyFluid.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTechnologyFluid.Location = New System.Drawing.Point(6, 19)
        Me.chkTechnologyFluid.Name = "chkTechnologyFluid"
        Me.chkTechnologyFluid.Size = New System.Drawing.Size(65, 17)
        Me.chkTechnologyFluid.TabIndex = 0
        Me.chkTechnologyFluid.Text = "Enabled"
        Me.chkTechnologyFluid.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cbxPatternEnabled)
        Me.GroupBox3.Controls.Add(Me.cbxPatternColorSwapping)
        Me.GroupBox3.Controls.Add(Me.rbtnPattern720)
        Me.GroupBox3.Controls.Add(Me.cbxPatternRotating)
        Me.GroupBox3.Controls.Add(Me.rbtnPattern1080)
        Me.GroupBox3.Location = New System.Drawing.Point(15, 75)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(200, 109)
        Me.GroupBox3.TabIndex = 6
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Pattern"
        '
        'cbxPatternEnabled
        '
        Me.cbxPatternEnabled.AutoSize = True
        Me.cbxPatternEnabled.Location = New System.Drawing.Point(7, 19)
        Me.cbxPatternEnabled.Name = "cbxPatternEnabled"
        Me.cbxPatternEnabled.Size = New System.Drawing.Size(65, 17)
        Me.cbxPatternEnabled.TabIndex = 1
        Me.cbxPatternEnabled.Text = "Enabled"
        Me.cbxPatternEnabled.UseVisualStyleBackColor = True
        '
        'cbxPatternColorSwapping
        '
        Me.cbxPatternColorSwapping.AutoSize = True
        Me.cbxPatternColorSwapping.Location = New System.Drawing.Point(7, 87)
        Me.cbxPatternColorSwapping.Name = "cbxPatternColorSwapping"
        Me.cbxPatternColorSwapping.Size = New System.Drawing.Size(137, 17)
        Me.cbxPatternColorSwapping.TabIndex = 5
        Me.cbxPatternColorSwapping.Text = "Pattern Color Swapping"
        Me.cbxPatternColorSwapping.UseVisualStyleBackColor = True
        '
        'rbtnPattern720
        '
        Me.rbtnPattern720.AutoSize = True
        Me.rbtnPattern720.Location = New System.Drawing.Point(106, 43)
        Me.rbtnPattern720.Name = "rbtnPattern720"
        Me.rbtnPattern720.Size = New System.Drawing.Size(87, 17)
        Me.rbtnPattern720.TabIndex = 2
        Me.rbtnPattern720.Text = "720P Pattern"
        Me.rbtnPattern720.UseVisualStyleBackColor = True
        '
        'cbxPatternRotating
        '
        Me.cbxPatternRotating.AutoSize = True
        Me.cbxPatternRotating.Location = New System.Drawing.Point(7, 65)
        Me.cbxPatternRotating.Name = "cbxPatternRotating"
        Me.cbxPatternRotating.Size = New System.Drawing.Size(103, 17)
        Me.cbxPatternRotating.TabIndex = 4
        Me.cbxPatternRotating.Text = "Pattern Rotating"
        Me.cbxPatternRotating.UseVisualStyleBackColor = True
        '
        'rbtnPattern1080
        '
        Me.rbtnPattern1080.AutoSize = True
        Me.rbtnPattern1080.Checked = True
        Me.rbtnPattern1080.Location = New System.Drawing.Point(7, 42)
        Me.rbtnPattern1080.Name = "rbtnPattern1080"
        Me.rbtnPattern1080.Size = New System.Drawing.Size(93, 17)
        Me.rbtnPattern1080.TabIndex = 3
        Me.rbtnPattern1080.TabStop = True
        Me.rbtnPattern1080.Text = "1080P Pattern"
        Me.rbtnPattern1080.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblVideoInputDetection)
        Me.GroupBox2.Controls.Add(Me.Label20)
        Me.GroupBox2.Location = New System.Drawing.Point(4, 45)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(381, 56)
        Me.GroupBox2.TabIndex = 37
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Video Input Detection"
        '
        'lblDeviceDetected
        '
        Me.lblDeviceDetected.AutoSize = True
        Me.lblDeviceDetected.Location = New System.Drawing.Point(149, 9)
        Me.lblDeviceDetected.Name = "lblDeviceDetected"
        Me.lblDeviceDetected.Size = New System.Drawing.Size(156, 13)
        Me.lblDeviceDetected.TabIndex = 38
        Me.lblDeviceDetected.Text = "No SYRILIA Device Detected!"
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(82, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 13)
        Me.Label2.TabIndex = 39
        Me.Label2.Text = "Product :"
        '
        'lblProduct
        '
        Me.lblProduct.AutoSize = True
        Me.lblProduct.Location = New System.Drawing.Point(149, 22)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(156, 13)
        Me.lblProduct.TabIndex = 40
        Me.lblProduct.Text = "No SYRILIA Device Detected!"
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(390, 383)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblDeviceDetected)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox14)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.GroupBox14.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblVideoInputDetection As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox14 As GroupBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label22 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents lblFX3Version As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents lblFPGAVersion As Label
    Friend WithEvents lblEDIDVersion As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkTechnologyFluid As CheckBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents lblDeviceDetected As Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents cbxPatternEnabled As CheckBox
    Friend WithEvents cbxPatternColorSwapping As CheckBox
    Friend WithEvents rbtnPattern720 As RadioButton
    Friend WithEvents cbxPatternRotating As CheckBox
    Friend WithEvents rbtnPattern1080 As RadioButton
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents btnGetInfo As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents lblProduct As Label
End Class
