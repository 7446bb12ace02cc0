<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Info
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Info))
        Me.pFooter = New System.Windows.Forms.Panel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdShowInfo = New System.Windows.Forms.Button()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.LstInfoGeneral = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.LstInfo = New System.Windows.Forms.ListView()
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnFindDrivers = New System.Windows.Forms.Button()
        Me.pFooter.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'pFooter
        '
        Me.pFooter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pFooter.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pFooter.Controls.Add(Me.lblStatus)
        Me.pFooter.Location = New System.Drawing.Point(12, 376)
        Me.pFooter.Name = "pFooter"
        Me.pFooter.Size = New System.Drawing.Size(506, 24)
        Me.pFooter.TabIndex = 9
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Blue
        Me.lblStatus.Location = New System.Drawing.Point(6, 3)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(22, 13)
        Me.lblStatus.TabIndex = 2
        Me.lblStatus.Text = "#0"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdClose.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.cmdClose.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent
        Me.cmdClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.cmdClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.cmdClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.Location = New System.Drawing.Point(524, 177)
        Me.cmdClose.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(88, 26)
        Me.cmdClose.TabIndex = 7
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdShowInfo
        '
        Me.cmdShowInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdShowInfo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdShowInfo.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.cmdShowInfo.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent
        Me.cmdShowInfo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.cmdShowInfo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.cmdShowInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdShowInfo.Location = New System.Drawing.Point(524, 13)
        Me.cmdShowInfo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdShowInfo.Name = "cmdShowInfo"
        Me.cmdShowInfo.Size = New System.Drawing.Size(88, 26)
        Me.cmdShowInfo.TabIndex = 5
        Me.cmdShowInfo.Text = "&Get Info"
        Me.cmdShowInfo.UseVisualStyleBackColor = True
        '
        'btnSend
        '
        Me.btnSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSend.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSend.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnSend.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent
        Me.btnSend.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.btnSend.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.btnSend.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSend.Location = New System.Drawing.Point(524, 91)
        Me.btnSend.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(88, 36)
        Me.btnSend.TabIndex = 10
        Me.btnSend.Text = "&Email to SYRILIA"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'btnCopy
        '
        Me.btnCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCopy.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCopy.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnCopy.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent
        Me.btnCopy.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.btnCopy.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.btnCopy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCopy.Location = New System.Drawing.Point(524, 47)
        Me.btnCopy.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(88, 36)
        Me.btnCopy.TabIndex = 11
        Me.btnCopy.Text = "C&opy to Clipboard"
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'LstInfoGeneral
        '
        Me.LstInfoGeneral.Alignment = System.Windows.Forms.ListViewAlignment.[Default]
        Me.LstInfoGeneral.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstInfoGeneral.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.LstInfoGeneral.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LstInfoGeneral.FullRowSelect = True
        Me.LstInfoGeneral.GridLines = True
        Me.LstInfoGeneral.Location = New System.Drawing.Point(3, 16)
        Me.LstInfoGeneral.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LstInfoGeneral.Name = "LstInfoGeneral"
        Me.LstInfoGeneral.Size = New System.Drawing.Size(500, 178)
        Me.LstInfoGeneral.TabIndex = 12
        Me.LstInfoGeneral.UseCompatibleStateImageBehavior = False
        Me.LstInfoGeneral.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Item"
        Me.ColumnHeader1.Width = 196
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Value"
        Me.ColumnHeader2.Width = 278
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.LstInfoGeneral)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(506, 197)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "General info"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.GroupBox2.Controls.Add(Me.LstInfo)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 209)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(506, 161)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Detailed info"
        '
        'LstInfo
        '
        Me.LstInfo.Alignment = System.Windows.Forms.ListViewAlignment.[Default]
        Me.LstInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstInfo.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.ColumnHeader4})
        Me.LstInfo.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LstInfo.FullRowSelect = True
        Me.LstInfo.GridLines = True
        Me.LstInfo.Location = New System.Drawing.Point(3, 16)
        Me.LstInfo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LstInfo.Name = "LstInfo"
        Me.LstInfo.Size = New System.Drawing.Size(500, 142)
        Me.LstInfo.TabIndex = 13
        Me.LstInfo.UseCompatibleStateImageBehavior = False
        Me.LstInfo.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Item"
        Me.ColumnHeader3.Width = 195
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Value"
        Me.ColumnHeader4.Width = 279
        '
        'btnFindDrivers
        '
        Me.btnFindDrivers.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFindDrivers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnFindDrivers.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.btnFindDrivers.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent
        Me.btnFindDrivers.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.btnFindDrivers.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.btnFindDrivers.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFindDrivers.Location = New System.Drawing.Point(524, 135)
        Me.btnFindDrivers.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnFindDrivers.Name = "btnFindDrivers"
        Me.btnFindDrivers.Size = New System.Drawing.Size(88, 36)
        Me.btnFindDrivers.TabIndex = 17
        Me.btnFindDrivers.Text = "Find drivers on the Web"
        Me.btnFindDrivers.UseVisualStyleBackColor = True
        '
        'Info
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 411)
        Me.Controls.Add(Me.btnFindDrivers)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCopy)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.pFooter)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdShowInfo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Info"
        Me.Text = "Info"
        Me.pFooter.ResumeLayout(False)
        Me.pFooter.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pFooter As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdShowInfo As System.Windows.Forms.Button
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents LstInfoGeneral As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents LstInfo As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnFindDrivers As System.Windows.Forms.Button
End Class
