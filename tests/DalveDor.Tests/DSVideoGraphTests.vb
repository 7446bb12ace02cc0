' The rules DSVideoGraph holds without DirectShow. The graph jobs themselves (list devices, build,
' play, grab, record, property pages) need DirectShow and COM, which this machine lacks.
Public Class DSVideoGraphTests

    Private Shared Function Cap(ByVal subType As Guid, ByVal avg As Single) As DSVideoGraph.VideoCapabilitiesDef
        Return New DSVideoGraph.VideoCapabilitiesDef With {.Width = 1920, .Height = 1080, .MinFrameRate = 1, .MaxFrameRate = 60, .AvgFrameRate = avg, .subType = subType}
    End Function

    <Fact>
    Public Sub CompareIgnoresOnlyTheAverageRate()
        Dim yuy2 As DSVideoGraph.VideoCapabilitiesDef = Cap(DirectShowLib.MediaSubType.YUY2, 30)
        Assert.True(yuy2.Compare(Cap(DirectShowLib.MediaSubType.YUY2, 60)))
        Assert.False(Cap(New Guid("11111111-0000-0010-8000-00aa00389b71"), 30).Compare(Cap(New Guid("22222222-0000-0010-8000-00aa00389b71"), 30)))
        Dim slower As DSVideoGraph.VideoCapabilitiesDef = Cap(DirectShowLib.MediaSubType.YUY2, 30)
        slower.MaxFrameRate = 30
        Assert.False(yuy2.Compare(slower))
    End Sub

    <Fact>
    Public Sub IsValidNeedsBothSizes()
        Assert.True(Cap(DirectShowLib.MediaSubType.NV12, 30).isvalid())
        Assert.False(New DSVideoGraph.VideoCapabilitiesDef With {.Width = 1920}.isvalid())
    End Sub

    <Fact>
    Public Sub NoResolutionBeforeAGraphIsBuilt()
        Dim graph As New DSVideoGraph("GENIE", DSVideoGraph.WindowType.PictureBox)
        Dim format As New DSVideoGraph.VideoFormat With {.Width = 640, .Height = 480, .FrameRate = 30}
        Assert.False(graph.GetVideoResolution(format))
        Assert.Equal(0L, format.Width)
        Assert.Equal(0L, format.Height)
        Assert.Equal(0.0F, format.FrameRate)
    End Sub

    <Fact>
    Public Sub BreakingAGraphNeverBuiltOnlyReportsItGone()
        Dim graph As New DSVideoGraph("GENIE", DSVideoGraph.WindowType.PictureBox)
        Dim built As New List(Of Boolean)
        Dim states As New List(Of DSVideoGraph.PlayState)
        AddHandler graph.OnGraphBuilded, Sub(s, b) built.Add(b)
        AddHandler graph.OnGraphStateChanged, Sub(s, st) states.Add(st)
        graph.BreakTheGraph()
        Assert.Equal({False}, built)
        Assert.Empty(states)
        Assert.False(graph.isGraphBuilded)
        Assert.Equal(DSVideoGraph.PlayState.Stopped, graph.State)
    End Sub

End Class
