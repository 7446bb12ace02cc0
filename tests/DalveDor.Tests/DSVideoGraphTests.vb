' The rules DSVideoGraph holds without DirectShow. The graph jobs themselves (list devices, build,
' play, record, property pages) need DirectShow and COM, which this machine lacks.
Public Class DSVideoGraphTests

    ''' <summary>
    ''' Every capability built here is 1920x1080 with rates 1 to 60, and only the subtype and
    ''' average rate vary, so each assert differs from the other side in just the field it tests.
    ''' </summary>
    Private Shared Function Cap(ByVal subType As Guid, ByVal avg As Single) As DSVideoGraph.VideoCapabilitiesDef
        Return New DSVideoGraph.VideoCapabilitiesDef With {.Width = 1920, .Height = 1080, .MinFrameRate = 1, .MaxFrameRate = 60, .AvgFrameRate = avg, .subType = subType}
    End Function

    <Fact>
    Public Sub CompareIgnoresOnlyTheAverageRate()
        Dim yuy2 As DSVideoGraph.VideoCapabilitiesDef = Cap(DirectShowLib.MediaSubType.YUY2, 30)
        ' Same subtype, size and min/max rates, with an average of 30 against 60: Compare still
        ' matches, so the average rate plays no part.
        Assert.True(yuy2.Compare(Cap(DirectShowLib.MediaSubType.YUY2, 60)))
        ' The two subtypes differ only in their first group, yet Compare fails, so the whole
        ' subtype GUID takes part in the match.
        Assert.False(Cap(New Guid("11111111-0000-0010-8000-00aa00389b71"), 30).Compare(Cap(New Guid("22222222-0000-0010-8000-00aa00389b71"), 30)))
        Dim slower As DSVideoGraph.VideoCapabilitiesDef = Cap(DirectShowLib.MediaSubType.YUY2, 30)
        ' Dropping MaxFrameRate from 60 to 30 breaks the match, so unlike the average the maximum
        ' rate counts.
        slower.MaxFrameRate = 30
        Assert.False(yuy2.Compare(slower))
    End Sub

    <Fact>
    Public Sub IsValidNeedsBothSizes()
        Assert.True(Cap(DirectShowLib.MediaSubType.NV12, 30).isvalid())
        ' Width alone with Height left at zero is not valid.
        Assert.False(New DSVideoGraph.VideoCapabilitiesDef With {.Width = 1920}.isvalid())
    End Sub

    <Fact>
    Public Sub NoResolutionBeforeAGraphIsBuilt()
        Dim graph As New DSVideoGraph("GENIE", DSVideoGraph.WindowType.PictureBox)
        Dim format As New DSVideoGraph.VideoFormat With {.Width = 640, .Height = 480, .FrameRate = 30}
        ' With no graph built the call fails, and the format the caller passed in at 640x480@30
        ' comes back all zeros rather than unchanged.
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
        ' Both handlers record every raise, so the asserts see exactly which events fired and with
        ' what value.
        AddHandler graph.OnGraphBuilded, Sub(s, b) built.Add(b)
        AddHandler graph.OnGraphStateChanged, Sub(s, st) states.Add(st)
        graph.BreakTheGraph()
        ' A single OnGraphBuilded with False and no state event at all: tearing down nothing is
        ' still reported once as "not built".
        Assert.Equal({False}, built)
        Assert.Empty(states)
        Assert.False(graph.isGraphBuilded)
        Assert.Equal(DSVideoGraph.PlayState.Stopped, graph.State)
    End Sub

    ' A grabber whose current frame is all grey (200), so the snapshot rules run without a graph.
    Private Class GreyGrabber
        Implements DirectShowLib.ISampleGrabber
        ''' <summary>
        ''' Fills exactly bufferSize bytes with 200, so the caller's buffer size decides how much is
        ''' written, and returns 0 as a COM success code.
        ''' </summary>
        Public Function GetCurrentBuffer(ByRef bufferSize As Integer, buffer As IntPtr) As Integer Implements DirectShowLib.ISampleGrabber.GetCurrentBuffer
            Runtime.InteropServices.Marshal.Copy(Enumerable.Repeat(CByte(200), bufferSize).ToArray(), 0, buffer, bufferSize)
            Return 0
        End Function
        Public Function SetOneShot(oneShot As Boolean) As Integer Implements DirectShowLib.ISampleGrabber.SetOneShot
            Return 0
        End Function
        Public Function SetMediaType(mt As DirectShowLib.AMMediaType) As Integer Implements DirectShowLib.ISampleGrabber.SetMediaType
            Return 0
        End Function
        Public Function GetConnectedMediaType(mt As DirectShowLib.AMMediaType) As Integer Implements DirectShowLib.ISampleGrabber.GetConnectedMediaType
            Return 0
        End Function
        Public Function SetBufferSamples(bufferThem As Boolean) As Integer Implements DirectShowLib.ISampleGrabber.SetBufferSamples
            Return 0
        End Function
        Public Function SetCallback(callback As DirectShowLib.ISampleGrabberCB, whichMethod As Integer) As Integer Implements DirectShowLib.ISampleGrabber.SetCallback
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Sets sampGrabber and VideoInfoHeader directly, so the frame-grab paths have a source and a
    ''' 64x32 frame size without a built graph.
    ''' </summary>
    Private Class GreyGraph
        Inherits DSVideoGraph
        Public Sub New()
            MyBase.New("GENIE", DSVideoGraph.WindowType.PictureBox)
            sampGrabber = New GreyGrabber()
            VideoInfoHeader = New DirectShowLib.VideoInfoHeader()
            VideoInfoHeader.BmiHeader.Width = 64
            VideoInfoHeader.BmiHeader.Height = 32
            ' Three bytes per pixel: 64 * 32 * 3 = 6144 bytes.
            VideoInfoHeader.BmiHeader.ImageSize = 64 * 32 * 3
        End Sub
    End Class

    <Fact>
    Public Sub GrabbedFramesKeepTheGrabbersPixels()
        Dim graph As New GreyGraph()
        Assert.Equal(CByte(200), graph.GrabAFrame()(0))
        ' The snapshot (a Bitmap, read late bound: this project has no System.Drawing reference)
        ' must keep its pixels once the buffer it was grabbed into is collected and reused.
        Dim snapshot As Object = graph.TakeAPicture3()
        ' Collects after the snapshot, so a snapshot still pointing into the grab buffer would see
        ' that memory freed.
        GC.Collect()
        Dim reuse As New List(Of Byte())
        ' Fifty blocks of 6144 + 64001 = 70145 bytes of 7 take up freed memory, so pixels read
        ' from reused memory would show 7, not 200.
        For k As Integer = 1 To 50
            reuse.Add(Enumerable.Repeat(CByte(7), 64 * 32 * 3 + 64001).ToArray())
        Next
        ' Pixel (63, 31) is the last one of the 64x32 frame, and 200 is &HC8, so opaque grey is
        ' &HFFC8C8C8.
        Assert.Equal(&HFFC8C8C8, CInt(snapshot.GetPixel(63, 31).ToArgb()))
    End Sub

End Class
