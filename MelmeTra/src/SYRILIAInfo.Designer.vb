Partial Public Class SYRILIAInfo
    Inherits SYRILIADVI_2_USB3

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'SYRILIAInfo
        '
        Me.Name = "SYRILIAInfo"
        Me.ResumeLayout(False)

    End Sub

End Class
