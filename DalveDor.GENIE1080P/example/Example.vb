' One short run of the library: list the capture devices, preview the first one in a PictureBox,
' grab a frame, stop. Without DirectShow (any machine but Windows) the library reports the
' PlatformNotSupportedException in its message box and no device is listed.
Module Example
    Function Main() As Integer
        Dim devices As String(,) = DSVideoGraph.ListVideoCaptureDevice()
        If devices Is Nothing Then
            Console.WriteLine("No capture device.")
            Return 1
        End If
        Dim box As New PictureBox With {.Dock = DockStyle.Fill}
        Dim form As New Form With {.Text = devices(0, 0)}
        form.Controls.Add(box)
        form.Show()
        Dim graph As New DSVideoGraph(devices(0, 0), box)
        AddHandler graph.OnWindowSizeRequested, Sub(s) graph.VideoWindowResized(0, 0, box.Width, box.Height)
        If Not graph.BuildTheGraph(devices(0, 0)) Then Return 1
        graph.Play(True)
        Threading.Thread.Sleep(1000)
        Application.DoEvents()
        Dim frame As Byte() = graph.GrabAFrame()
        Console.WriteLine("Grabbed " & If(frame Is Nothing, 0, frame.Length) & " bytes from " & devices(0, 0))
        graph.Play(False)
        graph.BreakTheGraph()
        Return 0
    End Function
End Module
