Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TelraRia.FormCapture
        End Sub
    End Class
End Namespace
