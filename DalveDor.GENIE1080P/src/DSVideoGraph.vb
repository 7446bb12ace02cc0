' Drives DirectShow video capture for one device chosen by friendly name: it lists the device's
' capture formats, applies a selected one, and builds either a preview graph shown in a PictureBox
' or an owner window, optionally through an analyzer filter and a sample grabber, or a separate
' recording graph that writes an ASF file. GetInterfaces creates fresh graph objects and filters,
' closing any existing graph first; CaptureVideo and BuildRecorderGraph then fill
' VideoCapabilities and SelectedCap, find the device, set its format and connect pins. The active
' format header is kept in VideoInfoHeader, which the snapshot and resolution methods read later.
' Play, Record and ChangePreviewState share one CurrentState whose setter raises
' OnGraphStateChanged, and the host window must pass its messages to Notify so graph events are
' drained. closeinterfaces releases every COM reference the class keeps, and the next build starts
' again from GetInterfaces.
Imports DirectShowLib
Imports System.Runtime.InteropServices


''' <summary>
''' Implements ISampleGrabberCB, but both callbacks below only write a debug line and return 0, and
''' CaptureVideo passes Nothing to SetCallback, so frames are taken by polling the grabber's buffer
''' in GrabAFrame and TakeAPicture3. Most COM references live in fields so that one closeinterfaces
''' call can release them all before GetInterfaces replaces them.
''' </summary>
Public Class DSVideoGraph
    Implements ISampleGrabberCB

    ''' <summary>
    ''' Chooses the owner of the video window and the notify target: SeparatedWindow uses the Handle
    ''' passed to the IntPtr constructor, PictureBox uses CapturePictureBox.Handle. The
    ''' frame-grabbing methods only work in PictureBox mode and show a message box otherwise.
    ''' </summary>
    Public Enum WindowType
        SeparatedWindow
        PictureBox
    End Enum

    ''' <summary>
    ''' State reported through State and OnGraphStateChanged. Play, Record, ChangePreviewState,
    ''' closeinterfaces and DisconnectTheGraph set it, and they move it only between Stopped and
    ''' Running.
    ''' </summary>
    Public Enum PlayState As Integer
        Stopped
        Paused
        Running
        Init
    End Enum

    ''' <summary>
    ''' Output of GetVideoResolution and GetSyriliaAnalyzerResolution. Both zero all three fields
    ''' before reading, so a False result can leave zeros or a partly filled value. FrameRate is in
    ''' frames per second; the analyzer path stores -1 for readings of 800000 or more.
    ''' </summary>
    Public Structure VideoFormat
        Public Width As Long
        Public Height As Long
        Public FrameRate As Single
    End Structure

    ''' <summary>
    ''' One entry of the capture pin's capability list, built by GetFilterCapabilities, or the pin's
    ''' current format, built by GetFormat. Rates come from DirectShow 100 ns intervals as
    ''' 10,000,000 / interval rounded to two decimals, and 0 stands for an interval that was not
    ''' reported. CaptureVideo matches subType by its text, so an entry made by the caller must
    ''' carry the same subtype Guid as a listed one to be applied.
    ''' </summary>
    Public Class VideoCapabilitiesDef
        Public Width As Long = 0
        Public Height As Long = 0
        Public MinFrameRate As Single = 0
        Public MaxFrameRate As Single = 0
        Public AvgFrameRate As Single = 0
        Public subType As Guid = New Guid()
        ''' <summary>
        ''' Readable name of subType from DirectShowLib's DsToString; Compare matches entries on
        ''' this text rather than on the Guid itself.
        ''' </summary>
        ReadOnly Property subTypeName As Object
            Get
                Return DsToString.MediaSubTypeToString(subType)
            End Get
        End Property
        ''' <summary>
        ''' True when both dimensions are positive. The Else branch has no Return, so the function
        ''' reaches its end and yields False, the default value of a Boolean function.
        ''' </summary>
        Function isvalid() As Boolean
            If Height > 0 AndAlso Width > 0 Then
                Return True
            Else

            End If
        End Function
        ''' <summary>
        ''' Matches height, width, subtype name and the minimum and maximum rates. AvgFrameRate is
        ''' left out, and an entry from GetFormat, whose MinFrameRate and MaxFrameRate stay 0,
        ''' compares unequal to any listed entry that reports rates, even at the same size and
        ''' subtype.
        ''' </summary>
        Function Compare(ElementCompared As VideoCapabilitiesDef) As Boolean
            If ElementCompared.Height = Height AndAlso ElementCompared.Width = Width AndAlso ElementCompared.subTypeName = subTypeName _
                AndAlso ElementCompared.MinFrameRate = MinFrameRate AndAlso ElementCompared.MaxFrameRate = MaxFrameRate Then
                Return True
            Else
                Return False
            End If

        End Function
    End Class


    ''' <summary>
    ''' Renderer statistics read through IQualProp by GetRenderStatistics, which sets every field to
    ''' -1 before reading, so -1 marks a value that was not obtained.
    ''' </summary>
    Public Structure RendereringProp
        Public AverageFrameRate As Integer
        Public SyncOffset As Integer
        Public DevSyncOffset As Integer 'Developer Sync Offset is reserved for developers of the renderer
        Public FramesDrawn As Integer
        Public FramesDropped As Integer
        Public Jitter As Integer
    End Structure
    ''' <summary>
    ''' Per-entry size the pin must report from GetNumberOfCapabilities. CaptureVideo and
    ''' GetFilterCapabilities walk the capability entries only when the reported size equals this
    ''' value; with any other size no format is applied and no capability is listed.
    ''' </summary>
    Public Const VIDEO_STREAM_CONFIG_CAPS As Integer = 128

    ''' <summary>
    ''' Parsing "0X8000" as base 16 gives 32768, so WM_GRAPHNOTIFY is 32769. GetInterfaces registers
    ''' that message number with the graph, and Notify compares incoming messages against it.
    ''' </summary>
    Dim WM_APP As Integer = Convert.ToInt32("0X8000", 16)
    Public WM_GRAPHNOTIFY As Integer = WM_APP + 1
    Dim UseAnalyzerFilterValue As Boolean = False
    ''' <summary>
    ''' Read when GetInterfaces creates filters and again while CaptureVideo connects pins, so it
    ''' must be set before BuildTheGraph; changing it on a built graph has no effect until the next
    ''' build.
    ''' </summary>
    Public Property UseAnalyzerFilter() As Boolean
        Get
            Return UseAnalyzerFilterValue
        End Get
        Set(ByVal m_Value As Boolean)
            UseAnalyzerFilterValue = m_Value
        End Set
    End Property
    Dim _CurrentState As PlayState = PlayState.Stopped
    ''' <summary>
    ''' Raises OnGraphStateChanged only when the value actually changes, and does so before storing
    ''' it, so a handler that reads State during the event still sees the previous state while its
    ''' GraphState argument carries the new one.
    ''' </summary>
    Private Property CurrentState As PlayState
        Get
            Return _CurrentState
        End Get
        Set(ByVal m_Value As PlayState)
            If m_Value <> _CurrentState Then
                RaiseEvent OnGraphStateChanged(Me, m_Value)
            End If
            _CurrentState = m_Value
        End Set
    End Property
    Public ReadOnly Property State() As PlayState
        Get
            Return _CurrentState
        End Get
    End Property

    ''' <summary>
    ''' Raised by SetupVideoWindow after the video window gets its owner and style and before it is
    ''' made visible, so a handler can call VideoWindowResized to place it first.
    ''' </summary>
    Public Event OnWindowSizeRequested(ByVal Sender As Object)
    Public Event OnGraphStateChanged(ByVal Sender As Object, ByVal GraphState As PlayState)
    ''' <summary>
    ''' Raised with True at the end of a successful CaptureVideo, and with False at the start of
    ''' closeinterfaces and DisconnectTheGraph, which includes the teardown GetInterfaces performs
    ''' before rebuilding an existing graph.
    ''' </summary>
    Public Event OnGraphBuilded(ByVal Sender As Object, ByVal GraphIsBuilded As Boolean)


    ''' <summary>
    ''' Filled by GetFilterCapabilities on each build; Nothing when the device is missing, the entry
    ''' size does not match or no entry has positive dimensions.
    ''' </summary>
    Dim _VideoCapabilities As VideoCapabilitiesDef()
    ''' <summary>
    ''' Format requested for the next build. It survives GetInterfaces and closeinterfaces, so a
    ''' value chosen for one device is reused when another device is built later; a build fills it
    ''' only when it is Nothing.
    ''' </summary>
    Dim _SelectedCap As VideoCapabilitiesDef
    Public ReadOnly Property VideoCapabilities() As VideoCapabilitiesDef()
        Get
            Return _VideoCapabilities
        End Get
    End Property

    ''' <summary>
    ''' Set before BuildTheGraph to choose a format. CaptureVideo applies it only to capability
    ''' entries whose width, height and subtype text match, using AvgFrameRate for the frame
    ''' interval; with no match the device keeps its current format.
    ''' </summary>
    Public Property SelectedCap() As VideoCapabilitiesDef
        Get
            Return _SelectedCap
        End Get
        Set(ByVal m_Value As VideoCapabilitiesDef)
            _SelectedCap = m_Value
        End Set
    End Property

    ''' <summary>
    ''' Friendly name of the device last matched by FindCaptureDevice; closeinterfaces and
    ''' DisconnectTheGraph reset it to an empty string.
    ''' </summary>
    Public ReadOnly Property FilterName() As String
        Get
            Return _FilterName
        End Get
    End Property

    ''' <summary>
    ''' CLSID read from the matched device's property bag in FindCaptureDevice; it keeps its last
    ''' value after the graph is closed.
    ''' </summary>
    Public ReadOnly Property SourceFilterCLSID() As Guid
        Get
            Return CLSID
        End Get
    End Property

    ''' <summary>
    ''' All five interfaces must exist and a device name must be stored. Before any device is found
    ''' _FilterName is Nothing, which VB compares equal to "", so a graph that has only passed
    ''' GetInterfaces still reads as not built.
    ''' </summary>
    Public ReadOnly Property isGraphBuilded() As Boolean
        Get
            If Not (Not GraphBuilder Is Nothing AndAlso Not CaptureGraphBuilder Is Nothing AndAlso Not VideoWindow Is Nothing AndAlso Not MediaControl Is Nothing AndAlso Not MediaEventEx Is Nothing) OrElse FilterName = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reflects only the value this class last stored; the graph itself is not queried, so a graph
    ''' that stopped on its own still reads as running.
    ''' </summary>
    Public ReadOnly Property isGraphRunning() As Boolean
        Get
            If _CurrentState = PlayState.Running Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' VideoWindow, MediaControl and MediaEventEx are casts of the same GraphBuilder object, made
    ''' in GetInterfaces; the preview graph is driven through them.
    ''' </summary>
    Dim VideoWindow As IVideoWindow = Nothing
    Dim MediaControl As IMediaControl = Nothing
    Dim MediaEventEx As IMediaEventEx = Nothing
    Protected GraphBuilder As IGraphBuilder = Nothing
    Protected CaptureGraphBuilder As ICaptureGraphBuilder2 = Nothing
    Protected ConfigStreamCaps As IAMStreamConfig = Nothing
    ''' <summary>
    ''' Control interface of FilterGraph, the separate graph that BuildRecorderGraph fills; Record
    ''' uses it and Play does not.
    ''' </summary>
    Dim MediaControlRecorder As IMediaControl = Nothing
    ''' <summary>
    ''' Second graph object created by GetInterfaces next to GraphBuilder; it holds the recording
    ''' chain and is the graph DisconnectTheGraph disconnects through.
    ''' </summary>
    Dim FilterGraph As IFilterGraph2 = Nothing
    ''' <summary>
    ''' Grabber filter and its ISampleGrabber view. CaptureVideo sets the grabber's media type and
    ''' buffering only when sampGrabber is not Nothing, and passes baseGrabFlt as the intermediate
    ''' filter in the separate-window capture path.
    ''' </summary>
    Protected baseGrabFlt As IBaseFilter = Nothing
    Protected sampGrabber As ISampleGrabber = Nothing
    Protected AViDecFlt As IBaseFilter = Nothing
    ''' <summary>
    ''' Renderer and RendererIQualProp are two views of one object created from CLSID_Renderer;
    ''' RendererDirectDraw and RendererIQualProDirectDraw are two views of the object created from
    ''' CLSID_RendererVMR9. NV12, YV12 and I420 formats use the second pair, every other subtype the
    ''' first.
    ''' </summary>
    Protected Renderer As IBaseFilter = Nothing
    Protected RendererIQualProp As IQualProp = Nothing
    Protected RendererDirectDraw As IBaseFilter = Nothing
    Protected RendererIQualProDirectDraw As IQualProp = Nothing
    ''' <summary>
    ''' baseSYRILIAFlt and SyriliaAnalyzer are the same object, created in GetInterfaces when
    ''' UseAnalyzerFilter is set; the GetSyrilia and SetSyrilia methods talk to it through the
    ''' second view.
    ''' </summary>
    Protected baseSYRILIAFlt As IBaseFilter = Nothing
    Dim SyriliaAnalyzer As SYRILIAInterfaceModule.ISourcePropertiesSyrilia = Nothing
    Protected videoRendererFilter As IBaseFilter = Nothing
    ''' <summary>
    ''' Created fresh in each CaptureVideo from DirectShowLib's AVIDec and Colour classes and added
    ''' to the preview graph; the YUY2 analyzer path connects to AVIDecompressorFilter explicitly.
    ''' </summary>
    Protected AVIDecompressorFilter As IBaseFilter = Nothing
    Protected ColorSpaceConverterFilter As IBaseFilter = Nothing
    ''' <summary>
    ''' Capture-category output pin of the device, found by FindPin in GetFilterCapabilities and
    ''' again in CaptureVideo; every connection made from the device starts at this pin.
    ''' </summary>
    Protected PinInput As IPin = Nothing
    ''' <summary>
    ''' Device filter stored by FindCaptureDevice; GetFormat and the source property-page methods
    ''' need it, and closeinterfaces releases it.
    ''' </summary>
    Protected SourceFilter As IBaseFilter
    ''' <summary>
    ''' Owner window for SeparatedWindow mode, given to the IntPtr constructor; it receives the
    ''' video window and the graph notifications.
    ''' </summary>
    Private Handle As IntPtr
    Protected CLSID As Guid
    Protected _FilterName As String
    ''' <summary>
    ''' Running object table registration of a graph; BuildRecorderGraph registers FilterGraph, and
    ''' Play disposes that entry and registers GraphBuilder instead.
    ''' </summary>
    Dim rot As DsROTEntry = Nothing
    ''' <summary>
    ''' Header of the active format: set by CaptureVideo from SetFormat, from the grabber's
    ''' connected type or from the pin's current format. The snapshot methods size their buffers
    ''' from it and GetVideoResolution reports from it; it is Nothing until a build first sets it,
    ''' and closeinterfaces leaves it as it was.
    ''' </summary>
    Protected VideoInfoHeader As VideoInfoHeader


    ''' <summary>
    ''' Target control in PictureBox mode; its Handle becomes both the video window owner and the
    ''' graph notify window, so it must be set before GetInterfaces runs.
    ''' </summary>
    Dim _CapturePictureBox As PictureBox

    Public Property CapturePictureBox() As PictureBox

        Get
            Return _CapturePictureBox
        End Get
        Set(ByVal m_Value As PictureBox)
            _CapturePictureBox = m_Value
        End Set
    End Property


    Dim _OutputType As WindowType
    Public Property OutputType() As WindowType
        Get

            Return _OutputType
        End Get
        Set(ByVal m_Value As WindowType)
            _OutputType = m_Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the mode but neither an owner handle nor a control: in PictureBox mode
    ''' CapturePictureBox must be assigned before a build, and in SeparatedWindow mode Handle stays
    ''' IntPtr.Zero.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal VideoOutput As WindowType)
        _OutputType = VideoOutput
        _SelectedCap = Nothing
        _VideoCapabilities = Nothing
    End Sub
    ''' <summary>
    ''' SeparatedWindow mode with the given owner window. The handle arrives ByRef, but only its
    ''' value is copied into Handle.
    ''' </summary>
    Public Sub New(ByVal name As String, ByRef outputForm As IntPtr)
        _OutputType = WindowType.SeparatedWindow
        Handle = outputForm
        CapturePictureBox = Nothing
        _SelectedCap = Nothing
        _VideoCapabilities = Nothing
    End Sub
    ''' <summary>
    ''' PictureBox mode; the control's Handle is read later, in GetInterfaces and SetupVideoWindow,
    ''' not here.
    ''' </summary>
    Public Sub New(ByVal name As String, ByRef CaptureBox As PictureBox)
        _OutputType = WindowType.PictureBox
        Handle = IntPtr.Zero
        CapturePictureBox = CaptureBox
        _SelectedCap = Nothing
        _VideoCapabilities = Nothing
    End Sub
    ''' <summary>
    ''' Grabber callbacks present to satisfy ISampleGrabberCB; they log and return 0. CaptureVideo
    ''' registers no callback, so the grabber does not call them for graphs this class builds.
    ''' </summary>
    Public Function BufferCB(ByVal SampleTime As Double, ByVal pBuffer As IntPtr, ByVal BufferLen As Integer) As Integer Implements ISampleGrabberCB.BufferCB
        Debug.WriteLine("ISampleGrabberCB::BufferCB ")
        Return 0
    End Function
    Public Function SampleCB(ByVal SampleTime As Double, ByVal pSample As IMediaSample) As Integer Implements ISampleGrabberCB.SampleCB
        Debug.WriteLine("ISampleGrabberCB::SampleCB")
        Return 0
    End Function

    ''' <summary>
    ''' Fills stat from the renderer matching the selected subtype, the same split CaptureVideo uses
    ''' when adding a renderer. Returns False when that renderer was not created, and when
    ''' _SelectedCap is Nothing the exception is caught and False returned. Getters run in field
    ''' order and each failure throws, so if get_FramesDrawn fails the caller gets False with
    ''' AverageFrameRate, SyncOffset and DevSyncOffset filled while FramesDropped and Jitter are
    ''' still -1.
    ''' </summary>
    Public Function GetRenderStatistics(ByRef stat As RendereringProp) As Boolean
        Dim hr As Integer = 0
        Dim qualProp As IQualProp = Nothing
        Try
            stat.AverageFrameRate = -1
            stat.SyncOffset = -1
            stat.DevSyncOffset = -1
            stat.FramesDrawn = -1
            stat.FramesDropped = -1
            stat.Jitter = -1
            If _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then
                qualProp = RendererIQualProDirectDraw

            Else
                qualProp = RendererIQualProp
            End If

            If Not qualProp Is Nothing Then
                hr = qualProp.get_AvgFrameRate(stat.AverageFrameRate)
                DsError.ThrowExceptionForHR(hr)
                hr = qualProp.get_AvgSyncOffset(stat.SyncOffset)
                DsError.ThrowExceptionForHR(hr)
                hr = qualProp.get_DevSyncOffset(stat.DevSyncOffset)
                DsError.ThrowExceptionForHR(hr)
                hr = qualProp.get_FramesDrawn(stat.FramesDrawn)
                DsError.ThrowExceptionForHR(hr)
                hr = qualProp.get_FramesDroppedInRenderer(stat.FramesDropped)
                DsError.ThrowExceptionForHR(hr)
                hr = qualProp.get_Jitter(stat.Jitter)
                DsError.ThrowExceptionForHR(hr)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Copies the grabber's latest buffered sample, kept because CaptureVideo turns on
    ''' SetBufferSamples, into a new array sized from VideoInfoHeader.BmiHeader.ImageSize. The bytes
    ''' come back raw in the grabber's connected format, with no header.
    ''' </summary>
    Public Function GrabAFrame() As Byte()
        If _OutputType = WindowType.PictureBox Then
            Dim size As Integer
            ' <size</R> En octets
            size = VideoInfoHeader.BmiHeader.ImageSize
            ' Sizes outside 1000 to 16,000,000 bytes return Nothing; a 1920x1080 24-bit frame,
            ' 1920 * 1080 * 3 = 6,220,800 bytes, passes.
            If size < 1000 OrElse size > 16000000 Then
                Return Nothing
            End If

            ' A VB array bound is the last index, so b holds size + 1 bytes while size is the byte
            ' count handed to the grabber.
            Dim b(size) As Byte

            ' Pinning keeps the array at a fixed address while native code writes through pBuffer;
            ' the handle is freed right after the copy, before the array is returned.
            Dim hGCHandle As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
            Dim pBuffer As IntPtr = hGCHandle.AddrOfPinnedObject()
            sampGrabber.GetCurrentBuffer(size, pBuffer)
            hGCHandle.Free()
            Return b
        Else
            MsgBox("Error samplegrabber is not supported yet in separated windows!")
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same buffered copy as GrabAFrame, wrapped as a 24-bit RGB Bitmap. It assumes the grabber
    ''' connected as RGB24, the type CaptureVideo requests, and returns a clone that owns its
    ''' pixels.
    ''' </summary>
    Public Function TakeAPicture3() As Bitmap
        If _OutputType = WindowType.PictureBox Then
            Dim size As Integer
            ' <size</R> En octets
            size = VideoInfoHeader.BmiHeader.ImageSize
            If size < 1000 OrElse size > 16000000 Then
                Return Nothing
            End If
            ' On alloue un buffer somme toute assez large, afin de permettre 
            ' d'éventuels traitements d'images
            Dim b(size + 64000) As Byte
            ' b holds size + 64001 bytes, more than one frame; only the first w * h * 3 bytes are
            ' read into the bitmap.
            Dim hGCHandle As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
            Dim pBuffer As IntPtr = hGCHandle.AddrOfPinnedObject()
            sampGrabber.GetCurrentBuffer(size, pBuffer)

            Dim w As Integer = VideoInfoHeader.BmiHeader.Width
            Dim h As Integer = VideoInfoHeader.BmiHeader.Height
            ' Widths must be multiples of 4 and both sides within 32 to 4096. A multiple-of-4
            ' width makes each 3-byte-per-pixel row a multiple of 4 bytes, so rows carry no
            ' padding and stride is simply w * 3; 1920 passes, 1366 fails because 1366 And 3 is 2.
            ' The array is unpinned before this early return.
            If ((w And 3) <> 0) Or (w < 32) Or (w > 4096) Or (h < 32) Or (h > 4096) Then
                hGCHandle.Free()
                Return Nothing
            End If
            ' With w = 1920 and h = 1080, stride is 5760 and the pointer moves 1079 * 5760 =
            ' 6,215,040 bytes to the start of the last row stored; the negative stride then walks
            ' upward through the buffer, giving the top row first.
            Dim stride As Integer = w * 3
            ' A cause du format de frame BMP, la premiere ligne (en haut) de la frame
            ' (en 32 bits) se trouve en bas de l'image. 
            ' Il faut donc se positionner sur le début de la derniere ligne.
            pBuffer += (h - 1) * stride
            ' On peut créer une image grace au constructeur de System.Drawing.Bitmap, il 
            ' faut lui passer :
            '   - <width</R> Largeur de l'image.
            '	- <height</R> Hauteur de l'image.
            '	- <stride</R> Le stride (en octets)
            '   - <PixelFormat</R> Format des pixels
            '   - <Scan0</R> Pointeur sur les données de l'image
            ' Notons que le stride doit être un negatif si le bitmap est retourné 
            ' verticalement 
            Dim frame As Bitmap = New Bitmap(w, h, -stride, System.Drawing.Imaging.PixelFormat.Format24bppRgb, pBuffer)
            ' frame only points into b, so it is copied before b is unpinned.
            Dim bmp As Bitmap = frame.Clone(New Rectangle(0, 0, w, h), frame.PixelFormat)
            ' The wrapper reads straight from b, so it is disposed before the array is unpinned;
            ' bmp, the clone, holds its own pixels.
            frame.Dispose()

            hGCHandle.Free()
            Return bmp
        Else
            MsgBox("Error snapshot are not supported yet in separated windows!")
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds the preview graph for the device with this friendly name and returns False when any
    ''' step fails; on failure the objects created so far stay in the fields until BreakTheGraph or
    ''' the next build.
    ''' </summary>
    Public Function BuildTheGraph(ByVal FilterName As String) As Boolean

        Return CaptureVideo(FilterName)
    End Function
    ''' <summary>
    ''' Stops and releases both graphs and every filter; FilterName becomes empty and State becomes
    ''' Stopped.
    ''' </summary>
    Public Sub BreakTheGraph()

        closeinterfaces()

    End Sub
    ''' <summary>
    ''' Refreshes VideoCapabilities and SelectedCap for a device. It calls GetInterfaces, which
    ''' closes any existing graph first, so calling it while previewing tears the preview down.
    ''' Errors are swallowed here; GetFilterCapabilities reports its own.
    ''' </summary>
    Public Sub updatecap(ByVal Filtername As String)
        Try
            GetInterfaces()
            _VideoCapabilities = Nothing
            _VideoCapabilities = GetFilterCapabilities(Filtername)
            If _SelectedCap Is Nothing Then
                _SelectedCap = GetFormat()
            End If
            If _SelectedCap Is Nothing AndAlso _VideoCapabilities IsNot Nothing AndAlso _VideoCapabilities.Length > 0 Then
                _SelectedCap = _VideoCapabilities(0)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds the preview graph in a fixed order: new interfaces, capability list and selected
    ''' format, graph attachment, optional grabber and analyzer setup, decoder filters, device
    ''' lookup, format change on the capture pin, adding the device, then pin connections chosen by
    ''' output mode, analyzer use and subtype. The format is set before the device joins the graph
    ''' so that the connections made afterwards use it. Any thrown error shows a message and returns
    ''' False.
    ''' </summary>
    Private Function CaptureVideo(ByVal FilterName As String) As Boolean
        Dim hr As Integer = 0


        Dim capFilter As IBaseFilter = Nothing

        Try
            GetInterfaces()
            _VideoCapabilities = Nothing
            _VideoCapabilities = GetFilterCapabilities(FilterName)
            ' An existing selection wins. GetFormat needs SourceFilter, which only
            ' FindCaptureDevice sets further down, so while it is still Nothing GetFormat returns
            ' Nothing and the first listed capability is taken instead.
            If _SelectedCap Is Nothing Then
                _SelectedCap = GetFormat()
            End If
            If _SelectedCap Is Nothing AndAlso _VideoCapabilities IsNot Nothing AndAlso _VideoCapabilities.Length > 0 Then
                _SelectedCap = _VideoCapabilities(0)
            End If
            ' attach the filter graph to the capture graph
            hr = CaptureGraphBuilder.SetFiltergraph(GraphBuilder)
            ' With the filter graph attached, the later RenderStream calls add any filters they
            ' insert to GraphBuilder.
            Debug.WriteLine("Attach the filter graph to the capture graph : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            ' Add the sample grabber filter and set it's media type
            If Not sampGrabber Is Nothing Then

                ' Create the media type for the Sample Grabber
                Dim SampGrabMediaType As New AMMediaType

                ' Set up the capture media type
                SampGrabMediaType.majorType = MediaType.Video
                ' RGB24 with a VideoInfo header is requested so the connected frames match what
                ' TakeAPicture3 decodes; the same type is set again before the renderer is
                ' connected.
                SampGrabMediaType.subType = MediaSubType.RGB24
                SampGrabMediaType.formatType = FormatType.VideoInfo

                ' Set the media type on the SampleGrabber
                hr = sampGrabber.SetMediaType(SampGrabMediaType)
                If hr < 0 Then Marshal.ThrowExceptionForHR(hr)
            End If
            ' The analyzer is added only when the flag is on and GetInterfaces managed to create
            ' it; a failed creation leaves the graph built without it.
            If UseAnalyzerFilterValue Then
                If Not baseSYRILIAFlt Is Nothing Then

                    ' Add the Analyzer filter to the graph
                    hr = GraphBuilder.AddFilter(baseSYRILIAFlt, "Inoggeni Analyzer")
                    Debug.WriteLine("Add Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
            End If


            ' AViDecFlt is optional: when its CLSID could not be created it is skipped without
            ' error.
            If Not AViDecFlt Is Nothing Then

                ' Add the AVI decompressor filter to the graph
                hr = GraphBuilder.AddFilter(AViDecFlt, "AVI decompressor")
                Debug.WriteLine("add AVI Decompressor to our graph : " + DsError.GetErrorText(hr))
                DsError.ThrowExceptionForHR(hr)
            End If
            ' These two are created unconditionally on every build and added beside AViDecFlt, so
            ' RenderStream can use them as converters, and the YUY2 analyzer path connects to
            ' AVIDecompressorFilter by pin.
            AVIDecompressorFilter = DirectCast(New AVIDec(), IBaseFilter)
            hr = GraphBuilder.AddFilter(AVIDecompressorFilter, "AVI Decompressor")
            DsError.ThrowExceptionForHR(hr)
            ColorSpaceConverterFilter = DirectCast(New Colour(), IBaseFilter)
            hr = GraphBuilder.AddFilter(ColorSpaceConverterFilter, "Color Space Converter")
            DsError.ThrowExceptionForHR(hr)


            ' Find the capture device in the System Device Enumerator and add it to the graph
            capFilter = FindCaptureDevice(FilterName)
            ' FindCaptureDevice binds the device again and sets SourceFilter, FilterName and
            ' CLSID; the pin found earlier in GetFilterCapabilities came from FindCapDevice's
            ' separate lookup and is replaced by the FindPin below.
            If capFilter Is Nothing Then
                Debug.WriteLine("Unable to find device")
                MsgBox("Unable to lock on " + FilterName + "!")
                Return False
            End If


            ' Retrieve the capture pin
            hr = CaptureGraphBuilder.FindPin(capFilter, PinDirection.Output, PinCategory.Capture, SYRILIAInterfaceModule.CLSID_MEdiaType_Video, False, 0, PinInput)
            ' Takes the first capture-category video output pin; an error result throws before the
            ' Nothing check is reached.
            Debug.WriteLine("Get the filter output pin : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            If Not PinInput Is Nothing Then

            Else

                MessageBox.Show("Input pin cannot be created!")
                Return False
            End If

            Dim iCount As Integer = 0
            Dim iSize As Integer = 0


            ' DirectCast on a COM object queries for IAMStreamConfig and throws when the pin lacks
            ' it; the outer Catch then reports it.
            ConfigStreamCaps = DirectCast(PinInput, IAMStreamConfig)
            iCount = 0
            iSize = 0
            If Not ConfigStreamCaps Is Nothing Then

            Else

                MessageBox.Show("unable to query the IAMStreamConfig interface of the pin!")
                Return False
            End If
            ' iCount is the number of capability entries and iSize the byte size of each; both
            ' come back before any entry is read.
            hr = ConfigStreamCaps.GetNumberOfCapabilities(iCount, iSize)
            Debug.WriteLine("GetNumberOfCapabilities return an error : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' Check the size to make sure we pass in the correct structure
            If iSize = VIDEO_STREAM_CONFIG_CAPS Then
                ' For each entry, GetStreamCaps returns a media type whose format block is read as
                ' a VideoInfoHeader and fills the unmanaged buffer with the capability structure;
                ' both are freed at the end of the pass.
                For i As Integer = 0 To iCount - 1
                    Dim scc As New VideoStreamConfigCaps()
                    Dim ptr As IntPtr = Marshal.AllocHGlobal((Marshal.SizeOf(scc)))

                    Dim mtConfig As AMMediaType = Nothing
                    Dim vidInfo As VideoInfoHeader = Nothing

                    ' Get the capabilities structure
                    hr = ConfigStreamCaps.GetStreamCaps(i, mtConfig, ptr)
                    Debug.WriteLine("GetNumberOfCapabilities return an error : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    Debug.WriteLine(mtConfig.subType.ToString())
                    ' Marshal data from the capabilities struct to managed object
                    Marshal.PtrToStructure(ptr, scc)


                    vidInfo = New VideoInfoHeader()
                    Marshal.PtrToStructure(mtConfig.formatPtr, vidInfo)

                    Debug.WriteLine("Set Format: " + vidInfo.BmiHeader.Width.ToString() + "x" + vidInfo.BmiHeader.Height.ToString() + "@" & Math.Round((10000000 / scc.MinFrameInterval), 2))
                    Debug.WriteLine("Set Format size: " + vidInfo.BmiHeader.ImageSize.ToString())
                    If mtConfig.subType = MediaSubType.RGB24 Then
                        Debug.WriteLine("Set Format media subtype: RGB24")
                    ElseIf mtConfig.subType = MediaSubType.UYVY Then
                        Debug.WriteLine("Set Format media subtype: UYVY")
                    ElseIf mtConfig.subType = MediaSubType.YUY2 Then
                        Debug.WriteLine("Set Format media subtype: YUY2")
                    ElseIf mtConfig.subType = MediaSubType.YUYV Then
                        Debug.WriteLine("Set Format media subtype: YUYV")
                    Else
                        Debug.WriteLine("Set Format media subtype: " + mtConfig.subType.ToString())
                    End If
                    ' Entries match on height, width and subtype text. Each matching entry is
                    ' applied in turn, so if the pin lists the same size and subtype twice,
                    ' SetFormat runs twice and the later entry's header is the one left in
                    ' VideoInfoHeader.
                    If _SelectedCap IsNot Nothing AndAlso _SelectedCap.Height = vidInfo.BmiHeader.Height AndAlso _SelectedCap.Width = vidInfo.BmiHeader.Width AndAlso _SelectedCap.subType.ToString() = mtConfig.subType.ToString() Then
                        ' Frame rates are turned into intervals in 100 ns units: 30 fps gives
                        ' 10,000,000 / 30 = 333,333. An AvgFrameRate of 0 (no interval given)
                        ' keeps the interval the capability lists.
                        If _SelectedCap.AvgFrameRate > 0 Then
                            ' CLng rounds the interval: 60 fps gives 10,000,000 / 60 = 166,666.67,
                            ' stored as 166,667.
                            vidInfo.AvgTimePerFrame = CLng((10000000 / _SelectedCap.AvgFrameRate))
                        End If
                        ' Copy the media structure back
                        Marshal.StructureToPtr(vidInfo, mtConfig.formatPtr, True)


                        ' Set the new format
                        hr = ConfigStreamCaps.SetFormat(mtConfig)
                        Debug.WriteLine("SetFormat return an error : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' Reading the header back from the block just passed to SetFormat keeps
                        ' VideoInfoHeader equal to the format given to the pin, which
                        ' GetVideoResolution later reports.
                        VideoInfoHeader = CType(Marshal.PtrToStructure(mtConfig.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)

                    End If

                    ' The capability buffer and the media type are freed on every pass, whether or
                    ' not the entry matched.
                    Marshal.DestroyStructure(ptr, GetType(VideoStreamConfigCaps))
                    Marshal.FreeHGlobal(ptr)
                    Marshal.DestroyStructure(mtConfig.formatPtr, GetType(VideoInfoHeader))
                    DsUtils.FreeAMMediaType(mtConfig)
                    mtConfig = Nothing
                    vidInfo = Nothing
                    scc = Nothing

                Next



            End If

            Debug.WriteLine("Count = " + iCount.ToString() + " Size = " + iSize.ToString())

            ' (NOTE: Other capture device capabilities can be checked here)

            ' Add Capture filter to our graph.
            hr = GraphBuilder.AddFilter(capFilter, "Video Capture")
            ' The device joins the graph only now, after the format is set, so the pin connections
            ' below negotiate with the chosen format.
            Debug.WriteLine("Add capture filter to our graph : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            ' Render the preview pin on the video capture filter


            If _OutputType = WindowType.PictureBox Then
                Dim sampleType As AMMediaType = New AMMediaType()
                If Not sampGrabber Is Nothing Then
                    sampleType.majorType = MediaType.Video
                    sampleType.subType = MediaSubType.RGB24
                    sampleType.formatType = FormatType.VideoInfo
                    hr = sampGrabber.SetMediaType(sampleType)
                    Debug.WriteLine("Create media type for sample grabber failed : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
                ' NV12, YV12 and I420 use the renderer created from CLSID_RendererVMR9; every
                ' other subtype uses Renderer. GetRenderStatistics makes the same choice when
                ' picking which IQualProp to read.
                If _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then
                    hr = GraphBuilder.AddFilter(RendererDirectDraw, "DirectDraw Renderer")
                    Debug.WriteLine("AddFilter renderer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                Else
                    hr = GraphBuilder.AddFilter(Renderer, "Renderer")
                    Debug.WriteLine("AddFilter renderer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If

                ' With the analyzer, the capture pin always feeds the analyzer's first input pin;
                ' what follows depends on the subtype: YUY2 goes through AVIDecompressorFilter,
                ' NV12, YV12 and I420 go straight to the DirectDraw renderer, and anything else is
                ' left to RenderStream from the analyzer to Renderer.
                If (UseAnalyzerFilterValue) AndAlso Not baseSYRILIAFlt Is Nothing Then
                    Dim pinAnalyzer As IPin = Nothing

                    hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, PinDirection.Input, Nothing, Nothing, False, 0, pinAnalyzer)
                    Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)


                    ' Add the Analyzer filter to the graph
                    hr = GraphBuilder.Connect(PinInput, pinAnalyzer)
                    Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    If _SelectedCap.subType = MediaSubType.YUY2 Then

                        Dim pinAnalyzerOutput As IPin = Nothing

                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, PinDirection.Output, Nothing, Nothing, False, 0, pinAnalyzerOutput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        Dim pinDecompressorInput As IPin = Nothing

                        hr = CaptureGraphBuilder.FindPin(AVIDecompressorFilter, PinDirection.Input, Nothing, Nothing, False, 0, pinDecompressorInput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        ' Add the Analyzer filter to the graph
                        hr = GraphBuilder.Connect(pinAnalyzerOutput, pinDecompressorInput)
                        Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        ' RenderStream from the decompressor lets the builder add any further
                        ' filters needed to reach Renderer; its result is checked once after the
                        ' End If, together with the other branches.
                        hr = CaptureGraphBuilder.RenderStream(Nothing, MediaType.Video, AVIDecompressorFilter, Nothing, Renderer)
                    ElseIf _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then

                        Dim pinAnalyzerOutput As IPin = Nothing


                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, PinDirection.Output, Nothing, Nothing, False, 0, pinAnalyzerOutput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        Dim pinRendererInput As IPin = Nothing


                        hr = CaptureGraphBuilder.FindPin(RendererDirectDraw, PinDirection.Input, Nothing, Nothing, False, 0, pinRendererInput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' Add the Analyzer filter to the graph
                        hr = GraphBuilder.Connect(pinAnalyzerOutput, pinRendererInput)
                        Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' After the explicit connection, Render is called on the capture pin; its
                        ' result is the one checked after the End If.
                        hr = GraphBuilder.Render(PinInput)
                    Else

                        ' For other subtypes the builder connects the analyzer's output to
                        ' Renderer, inserting whatever conversion filters it needs.
                        hr = CaptureGraphBuilder.RenderStream(Nothing, MediaType.Video, baseSYRILIAFlt, Nothing, Renderer)

                    End If
                    Debug.WriteLine("Render the preview pin on the video capture filter : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                Else
                    ' Without the analyzer, planar subtypes are connected pin to pin to the
                    ' DirectDraw renderer, while other subtypes are rendered from the capture
                    ' category of capFilter to Renderer with no intermediate filter named.
                    If _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then


                        Dim pinRendererInput As IPin = Nothing


                        hr = CaptureGraphBuilder.FindPin(RendererDirectDraw, PinDirection.Input, Nothing, Nothing, False, 0, pinRendererInput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' Add the Analyzer filter to the graph
                        hr = GraphBuilder.Connect(Me.PinInput, pinRendererInput)
                        Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Render(PinInput)
                    Else

                        hr = CaptureGraphBuilder.RenderStream(PinCategory.Capture, MediaType.Video, capFilter, Nothing, Renderer)
                    End If
                    Debug.WriteLine("Render the preview pin on the video capture filter : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
                If Not sampGrabber Is Nothing Then
                    ' Retrieve the media type from the SampleGrabber
                    sampleType = New AMMediaType()
                    ' The grabber's connected type gives the actual frame layout; its header
                    ' becomes VideoInfoHeader, which GrabAFrame and TakeAPicture3 use for size,
                    ' width and height.
                    hr = sampGrabber.GetConnectedMediaType(sampleType)
                    Debug.WriteLine("GetConnectedMediaType : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' Make sure we got the right type of media
                    If (sampleType.formatType <> FormatType.VideoInfo) Or (sampleType.formatPtr = IntPtr.Zero) Then

                        ' A non-VideoInfo type or a missing format block raises this message box
                        ' but does not stop the build.
                        MsgBox("Unknown Grabber Media Format", MsgBoxStyle.OkOnly)
                    End If
                    ' Grab the size info needed for ISampleGrabberCB::BufferCB()

                    VideoInfoHeader = DirectCast(Marshal.PtrToStructure(sampleType.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)

                    ' The VideoInfoHeader allocates its memory itself, so free what we've got
                    Marshal.FreeCoTaskMem(sampleType.formatPtr)
                    ' The format block is freed here and the pointer cleared; VideoInfoHeader
                    ' keeps the managed copy made just before.
                    sampleType.formatPtr = IntPtr.Zero

                    ' We choose Buffer Mode where we can reach the frame located in a pointer,
                    ' without one shot mode
                    hr = sampGrabber.SetBufferSamples(True)
                    ' Buffering keeps the latest sample for GetCurrentBuffer, and one-shot off
                    ' keeps the graph running after the first sample; without buffering the
                    ' snapshot methods have no frame to copy.
                    Debug.WriteLine("SetBufferSamples : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    hr = sampGrabber.SetOneShot(False)
                    Debug.WriteLine("SetOneShot : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)


                    ' No callback is used on the SampleGrabber filter
                    hr = sampGrabber.SetCallback(Nothing, 0)
                    ' With no callback registered, the grabber does not call this class's BufferCB
                    ' or SampleCB.
                    Debug.WriteLine("SetCallback : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
            Else
                ' Add the video renderer to the graph


                Dim sampleType As AMMediaType = New AMMediaType()
                ' Separate-window mode makes the same renderer and analyzer choices as PictureBox
                ' mode; only the path without the analyzer differs for non-planar subtypes, where
                ' baseGrabFlt is passed as an intermediate filter.
                If Not sampGrabber Is Nothing Then
                    sampleType.majorType = MediaType.Video
                    sampleType.subType = MediaSubType.RGB24
                    sampleType.formatType = FormatType.VideoInfo
                    hr = sampGrabber.SetMediaType(sampleType)
                    Debug.WriteLine("Create media type for sample grabber failed : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
                If _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then
                    hr = GraphBuilder.AddFilter(RendererDirectDraw, "DirectDraw Renderer")
                    Debug.WriteLine("AddFilter renderer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                Else
                    hr = GraphBuilder.AddFilter(Renderer, "Renderer")
                    Debug.WriteLine("AddFilter renderer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
                If UseAnalyzerFilterValue AndAlso Not baseSYRILIAFlt Is Nothing Then
                    Dim pinAnalyzer As IPin = Nothing

                    hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, PinDirection.Input, Nothing, Nothing, False, 0, pinAnalyzer)
                    Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' Add the Analyzer filter to the graph
                    hr = GraphBuilder.Connect(PinInput, pinAnalyzer)
                    Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    If _SelectedCap.subType = MediaSubType.YUY2 Then

                        Dim pinAnalyzerOutput As IPin = Nothing

                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, PinDirection.Output, Nothing, Nothing, False, 0, pinAnalyzerOutput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        Dim pinDecompressorInput As IPin = Nothing

                        hr = CaptureGraphBuilder.FindPin(AVIDecompressorFilter, PinDirection.Input, Nothing, Nothing, False, 0, pinDecompressorInput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        ' Add the Analyzer filter to the graph
                        hr = GraphBuilder.Connect(pinAnalyzerOutput, pinDecompressorInput)
                        Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        hr = CaptureGraphBuilder.RenderStream(Nothing, MediaType.Video, AVIDecompressorFilter, Nothing, Renderer)

                    ElseIf _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then

                        Dim pinAnalyzerOutput As IPin = Nothing


                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, PinDirection.Output, Nothing, Nothing, False, 0, pinAnalyzerOutput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        Dim pinRendererInput As IPin = Nothing


                        hr = CaptureGraphBuilder.FindPin(RendererDirectDraw, PinDirection.Input, Nothing, Nothing, False, 0, pinRendererInput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' Add the Analyzer filter to the graph
                        hr = GraphBuilder.Connect(pinAnalyzerOutput, pinRendererInput)
                        Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Render(PinInput)
                    Else

                        hr = CaptureGraphBuilder.RenderStream(Nothing, MediaType.Video, baseSYRILIAFlt, Nothing, Renderer)
                    End If
                Else
                    If _SelectedCap.subType = MediaSubType.NV12 Or _SelectedCap.subType = MediaSubType.YV12 Or _SelectedCap.subType = MediaSubType.I420 Then


                        Dim pinRendererInput As IPin = Nothing


                        hr = CaptureGraphBuilder.FindPin(RendererDirectDraw, PinDirection.Input, Nothing, Nothing, False, 0, pinRendererInput)
                        Debug.WriteLine("FindPin of Syrilia analyser to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' Add the Analyzer filter to the graph
                        hr = GraphBuilder.Connect(Me.PinInput, pinRendererInput)
                        Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Render(PinInput)


                    Else

                        ' The capture category is rendered through baseGrabFlt when it is set, so
                        ' frames pass the grabber before reaching Renderer.
                        hr = CaptureGraphBuilder.RenderStream(PinCategory.Capture, MediaType.Video, capFilter, baseGrabFlt, Renderer)
                        Debug.WriteLine("Render the preview pin on the video capture filter : " + DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                    End If

                End If
            End If
            ' In separate-window mode no grabber type is read, so VideoInfoHeader is taken from
            ' the capture pin's current format instead, which GetVideoResolution then reports.
            If _OutputType = WindowType.SeparatedWindow Then

                Dim scc As New VideoStreamConfigCaps()
                Dim ptr As IntPtr = Marshal.AllocHGlobal((Marshal.SizeOf(scc)))

                Dim mtConfig As AMMediaType = Nothing

                ' Get the current format
                hr = ConfigStreamCaps.GetFormat(mtConfig)
                Debug.WriteLine("GetNumberOfCapabilities return an error : " + DsError.GetErrorText(hr))
                DsError.ThrowExceptionForHR(hr)
                ' Marshal data from the capabilities struct to managed object
                Marshal.PtrToStructure(ptr, scc)

                VideoInfoHeader = DirectCast(Marshal.PtrToStructure(mtConfig.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
                Marshal.DestroyStructure(ptr, GetType(VideoStreamConfigCaps))
                Marshal.FreeHGlobal(ptr)
                Marshal.DestroyStructure(mtConfig.formatPtr, GetType(VideoInfoHeader))
                DsUtils.FreeAMMediaType(mtConfig)
                mtConfig = Nothing
                scc = Nothing

            End If
            ' Indicate we're ready for everyone else
            RaiseEvent OnGraphBuilded(Me, True)

            ' capFilter is the wrapper SourceFilter holds, so it is not released here:
            ' closeinterfaces releases it with SourceFilter.
            Return True
        Catch ex As Exception
            ' Any exception lands here: the message includes the full exception text, and the
            ' objects created so far remain in the fields until closeinterfaces runs.
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the pin's current format as a VideoCapabilitiesDef with width, height, subtype and
    ''' an average rate; MinFrameRate and MaxFrameRate stay 0. It needs SourceFilter and PinInput,
    ''' and it replaces ConfigStreamCaps with a fresh cast of PinInput. Errors show a message and
    ''' return Nothing.
    ''' </summary>
    Public Function GetFormat() As VideoCapabilitiesDef
        Dim hr As Integer = 0
        Dim currentCap As VideoCapabilitiesDef = Nothing

        Try

            ' Search the output pin for the capture filter.
            If Me.SourceFilter Is Nothing OrElse PinInput Is Nothing Then
                Debug.WriteLine("Unable to find device")
                Return Nothing
            End If

            ConfigStreamCaps = DirectCast(PinInput, IAMStreamConfig)


            If ConfigStreamCaps Is Nothing Then
                Return Nothing
            End If

            Dim AMsubtype As AMMediaType = Nothing
            hr = ConfigStreamCaps.GetFormat(AMsubtype)
            Debug.WriteLine("GetFormat return an error : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            Dim vidInfo As VideoInfoHeader = Nothing
            vidInfo = New VideoInfoHeader()
            Marshal.PtrToStructure(AMsubtype.formatPtr, vidInfo)

            Debug.WriteLine("Get Format: " + vidInfo.BmiHeader.Width.ToString() + "x" + vidInfo.BmiHeader.Height.ToString())
            Debug.WriteLine("Get Format size: " + vidInfo.BmiHeader.ImageSize.ToString())

            currentCap = New VideoCapabilitiesDef()
            currentCap.Height = vidInfo.BmiHeader.Height
            currentCap.Width = vidInfo.BmiHeader.Width
            currentCap.subType = AMsubtype.subType
            ' vidInfo is a managed copy made by PtrToStructure, so freeing the media type here
            ' does not affect the values read afterwards.
            DsUtils.FreeAMMediaType(AMsubtype)

            ' If no AvgTimePerFrame value was returned then the below expression will cause
            ' a DivByZero exception.  If no FPS value was returned set to 0.
            If vidInfo.AvgTimePerFrame > 0 Then
                ' An interval of 333,333 gives 10,000,000 / 333,333 = 30.00003, rounded to 30.
                currentCap.AvgFrameRate = CSng(Math.Round((10000000 / vidInfo.AvgTimePerFrame), 2))
            Else
                currentCap.AvgFrameRate = 0
            End If
            Return currentCap

        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists the device's capture formats with positive dimensions. It finds the device through the
    ''' shared FindCapDevice, so SourceFilter, FilterName and CLSID are untouched, but it stores the
    ''' capture pin in PinInput and its IAMStreamConfig in ConfigStreamCaps. It uses the
    ''' CaptureGraphBuilder field, so GetInterfaces must run first. Returns Nothing when the device
    ''' or pin is missing, when the entry size differs from VIDEO_STREAM_CONFIG_CAPS, or when no
    ''' entry qualifies.
    ''' </summary>
    Public Function GetFilterCapabilities(ByVal FilterName As String) As VideoCapabilitiesDef()
        Dim hr As Integer = 0
        Dim capFilter As IBaseFilter = Nothing
        Dim capabilities As VideoCapabilitiesDef() = Nothing
        Dim currentI As Integer = 0

        Try

            capFilter = FindCapDevice(FilterName)
            If capFilter Is Nothing Then
                Debug.WriteLine("Unable to find device")
                Return Nothing
            End If


            ' Search the output pin for the capture filter.
            hr = CaptureGraphBuilder.FindPin(capFilter, PinDirection.Output, PinCategory.Capture, SYRILIAInterfaceModule.CLSID_MEdiaType_Video, False, 0, PinInput)
            Debug.WriteLine("Get the filter output pin : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            If PinInput Is Nothing Then
                Return Nothing
            End If

            ' If the cast throws, ConfigStreamCaps keeps whatever it held before, and the check
            ' below returns Nothing when that is Nothing.
            Try
                ConfigStreamCaps = DirectCast(PinInput, IAMStreamConfig)

            Catch
                Debug.WriteLine("ooops the inferface IAMStreamconfig")
            End Try


            If ConfigStreamCaps Is Nothing Then
                Return Nothing
            End If

            Dim iCount As Integer = 0
            Dim iSize As Integer = 0


            If ConfigStreamCaps Is Nothing Then
                Return Nothing
            End If
            hr = ConfigStreamCaps.GetNumberOfCapabilities(iCount, iSize)
            Debug.WriteLine("GetNumberOfCapabilities return an error : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' Check the size to make sure we pass in the correct structure
            If iSize = VIDEO_STREAM_CONFIG_CAPS Then
                For i As Integer = 0 To iCount - 1
                    Dim scc As New VideoStreamConfigCaps()
                    Dim ptr As IntPtr = Marshal.AllocHGlobal((Marshal.SizeOf(scc)))

                    Dim mtConfig As AMMediaType = Nothing
                    Dim vidInfo As VideoInfoHeader = Nothing

                    ' Get the capabilities structure
                    hr = ConfigStreamCaps.GetStreamCaps(i, mtConfig, ptr)
                    Debug.WriteLine("GetNumberOfCapabilities return an error : " + DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    Debug.WriteLine(mtConfig.subType.ToString())
                    ' Marshal data from the capabilities struct to managed object
                    Marshal.PtrToStructure(ptr, scc)

                    vidInfo = New VideoInfoHeader()
                    Marshal.PtrToStructure(mtConfig.formatPtr, vidInfo)

                    ' If no MinFrameInterval value was returned then the below expression will cause
                    ' a DivByZero exception.  If no FPS value was returned set to 0.
                    If scc.MinFrameInterval > 0 Then
                        Debug.WriteLine("Set Format: " + vidInfo.BmiHeader.Width.ToString() + "x" + vidInfo.BmiHeader.Height.ToString() + "@" & Math.Round((10000000 / scc.MinFrameInterval), 2))
                    Else
                        Debug.WriteLine("Set Format: " + vidInfo.BmiHeader.Width.ToString() + "x" + vidInfo.BmiHeader.Height.ToString())
                    End If
                    Debug.WriteLine("Set Format size: " + vidInfo.BmiHeader.ImageSize.ToString())
                    If mtConfig.subType = MediaSubType.RGB24 Then
                        Debug.WriteLine("Set Format media subtype: RGB24")
                    ElseIf mtConfig.subType = MediaSubType.UYVY Then
                        Debug.WriteLine("Set Format media subtype: UYVY")
                    ElseIf mtConfig.subType = MediaSubType.YUY2 Then
                        Debug.WriteLine("Set Format media subtype: YUY2")
                    ElseIf mtConfig.subType = MediaSubType.YUYV Then
                        Debug.WriteLine("Set Format media subtype: YUYV")
                    Else
                        Debug.WriteLine("Set Format media subtype: " + mtConfig.subType.ToString())
                    End If


                    ' For 720x480, 713x480, 640x480, and 320x240 there is a bad driver issue
                    ' with the Hauppauge 1200 video capture card, and possibly others, where
                    ' the vidInfo.BmiHeader.Height is a negative number when it should be a
                    ' positive number.  (The MS sample grabber filter has a bug where it simply sets
                    ' the height to be a negative number without checking if it already is a negative
                    ' number.  This bug was found in the sample grabber BufferCallback() function.
                    ' This is why the if expression has the extra check to make sure the Height is > 0.
                    If vidInfo.BmiHeader.Height > 0 AndAlso vidInfo.BmiHeader.Width > 0 Then

                        ' Add an extra position in the array for the next entry.
                        ReDim Preserve capabilities(currentI)
                        ' The array grows by one slot per kept entry: with five entries of which
                        ' one reports a negative height, the result has four elements, indexed 0
                        ' to 3, and the skipped entry leaves no gap.
                        capabilities(currentI) = New VideoCapabilitiesDef()
                        capabilities(currentI).Height = vidInfo.BmiHeader.Height
                        capabilities(currentI).Width = vidInfo.BmiHeader.Width
                        capabilities(currentI).subType = mtConfig.subType

                        ' If no MinFrameInterval value was returned then the below expression will cause
                        ' a DivByZero exception.  If no FPS value was returned set to 0.
                        If scc.MinFrameInterval > 0 Then
                            ' The shortest interval gives the highest rate: MinFrameInterval
                            ' 333,333 yields MaxFrameRate 30, and MaxFrameInterval 2,000,000
                            ' yields MinFrameRate 5.
                            capabilities(currentI).MaxFrameRate = CSng(Math.Round((10000000 / scc.MinFrameInterval), 2))
                        Else
                            capabilities(currentI).MaxFrameRate = 0
                        End If
                        If scc.MaxFrameInterval > 0 Then
                            capabilities(currentI).MinFrameRate = CSng(Math.Round((10000000 / scc.MaxFrameInterval), 2))
                        Else
                            capabilities(currentI).MinFrameRate = 0
                        End If


                        ' AvgFrameRate comes from the header in the entry's media type rather than
                        ' from the capability range.
                        If vidInfo.AvgTimePerFrame > 0 Then
                            capabilities(currentI).AvgFrameRate = CSng(Math.Round((10000000 / vidInfo.AvgTimePerFrame), 2))

                        Else
                            capabilities(currentI).AvgFrameRate = 0

                        End If

                        currentI += 1
                    End If

                    ' Freed on every pass whether or not the entry was kept.
                    Marshal.DestroyStructure(ptr, GetType(VideoStreamConfigCaps))
                    Marshal.FreeHGlobal(ptr)
                    Marshal.DestroyStructure(mtConfig.formatPtr, GetType(VideoInfoHeader))
                    DsUtils.FreeAMMediaType(mtConfig)
                    mtConfig = Nothing
                    vidInfo = Nothing
                    scc = Nothing
                Next
            End If

            Debug.WriteLine("Count = " + iCount.ToString() + " Size = " + iSize.ToString())
            Return capabilities

        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Shared check used by ListVideoCaptureDevice: binds the device, finds its capture-category
    ''' video output pin with a temporary capture builder and tests for IAMStreamConfig. Every path,
    ''' including the early returns inside Try, passes through Finally, which releases each local
    ''' COM reference. FindCapDevice shows its own message on error and returns Nothing, which gives
    ''' False here, as does any exception.
    ''' </summary>
    Public Shared Function TestFilterSupportIAMStreamConfig(ByVal FilterName As String) As Boolean
        Dim hr As Integer = 0
        Dim capFilter As IBaseFilter = Nothing
        Dim CaptureGraphBuilder As ICaptureGraphBuilder2 = Nothing
        Dim PinInput As IPin = Nothing
        Dim ConfigStreamCaps As IAMStreamConfig = Nothing
        Try

            capFilter = FindCapDevice(FilterName)
            If capFilter Is Nothing Then
                Return False
            End If
            CaptureGraphBuilder = DirectCast(New CaptureGraphBuilder2(), ICaptureGraphBuilder2)


            ' Search the output pin for the capture filter.
            hr = CaptureGraphBuilder.FindPin(capFilter, PinDirection.Output, PinCategory.Capture, SYRILIAInterfaceModule.CLSID_MEdiaType_Video, False, 0, PinInput)
            Debug.WriteLine("Get the filter output pin : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            If PinInput Is Nothing Then
                Return False
            End If

            Try
                ConfigStreamCaps = DirectCast(PinInput, IAMStreamConfig)

            Catch
                Debug.WriteLine("ooops the inferface IAMStreamconfig")
                Return False
            End Try
            If ConfigStreamCaps Is Nothing Then
                Return False

            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not CaptureGraphBuilder Is Nothing Then
                Marshal.ReleaseComObject(CaptureGraphBuilder)
                CaptureGraphBuilder = Nothing
            End If
            If Not PinInput Is Nothing Then
                Marshal.ReleaseComObject(PinInput)
                PinInput = Nothing
            End If
            If Not ConfigStreamCaps Is Nothing Then
                Marshal.ReleaseComObject(ConfigStreamCaps)
                ConfigStreamCaps = Nothing
            End If
            If Not capFilter Is Nothing Then
                Marshal.ReleaseComObject(capFilter)
                capFilter = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads rate and size from the analyzer. The size fields and FrameRate are zeroed first; the
    ''' rate is read before the size, so a failing size query returns False with FrameRate already
    ''' set. A reading of 2997 gives 29.97, and any reading of 800000 or more is stored as -1.
    ''' </summary>
    Public Function GetSyriliaAnalyzerResolution(ByRef PixelFormat As VideoFormat) As Boolean

        Dim hr As SYRILIAInterfaceModule.HRESULT = SYRILIAInterfaceModule.HRESULT.S_FALSE
        Try
            Dim FrameRate As Int64 = 0
            PixelFormat.FrameRate = 0
            PixelFormat.Height = 0
            PixelFormat.Width = 0
            If (Not SyriliaAnalyzer Is Nothing) Then

                hr = SyriliaAnalyzer.GetFrameRate(FrameRate)
                If hr <> SYRILIAInterfaceModule.HRESULT.S_OK Then
                    Return False
                End If
                If 800000L <= FrameRate Then
                    PixelFormat.FrameRate = -1
                Else
                    PixelFormat.FrameRate = CSng(FrameRate / 100)
                End If
                hr = SyriliaAnalyzer.GetFormat(PixelFormat.Width, PixelFormat.Height)

                If hr <> SYRILIAInterfaceModule.HRESULT.S_OK Then
                    Return False
                End If
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the start and stop presentation time stamps from the analyzer; both are zeroed first
    ''' and the method stops at the first result other than S_OK, so a failing stop query returns
    ''' False with PTSStart already filled.
    ''' </summary>
    Public Function GetSyriliaAnalyzerPTS(ByRef PTSStart As Int64, ByRef PTSEnd As Int64) As Boolean

        Dim hr As SYRILIAInterfaceModule.HRESULT = SYRILIAInterfaceModule.HRESULT.S_FALSE
        Try
            PTSStart = 0
            PTSEnd = 0
            If (Not SyriliaAnalyzer Is Nothing) Then

                hr = SyriliaAnalyzer.GetPresentationTimeStampStart(PTSStart)
                If hr <> SYRILIAInterfaceModule.HRESULT.S_OK Then
                    Return False
                End If

                hr = SyriliaAnalyzer.GetPresentationTimeStampStop(PTSEnd)

                If hr <> SYRILIAInterfaceModule.HRESULT.S_OK Then
                    Return False
                End If
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Any nonzero byte from the analyzer counts as enabled; Enabled stays False when the analyzer
    ''' is missing or the query fails.
    ''' </summary>
    Public Function getSyriliaAnalyzerPTSRegenerationMode(ByRef Enabled As Boolean) As Boolean
        Dim hr As SYRILIAInterfaceModule.HRESULT = SYRILIAInterfaceModule.HRESULT.S_FALSE
        Dim r As Byte = 0
        Try
            Enabled = False
            If (Not SyriliaAnalyzer Is Nothing) Then

                hr = SyriliaAnalyzer.GetPTSRegenerationMode(r)
                If hr <> SYRILIAInterfaceModule.HRESULT.S_OK Then
                    Return False
                End If
                If r <> 0 Then

                    Enabled = True
                End If

                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True is sent as 1 and False as 0; the result is False when no analyzer exists or the call
    ''' does not return S_OK.
    ''' </summary>
    Public Function SetSyriliaAnalyzerPTSRegenerationMode(ByVal Enabled As Boolean) As Boolean
        Dim hr As SYRILIAInterfaceModule.HRESULT = SYRILIAInterfaceModule.HRESULT.S_FALSE
        Dim r As Byte = 0
        Try
            If Enabled Then
                r = 1
            End If
            If (Not SyriliaAnalyzer Is Nothing) Then

                hr = SyriliaAnalyzer.SetPTSRegenerationMode(r)
                If hr <> SYRILIAInterfaceModule.HRESULT.S_OK Then
                    Return False
                End If
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports VideoInfoHeader as last stored by CaptureVideo. Until a build sets it, it is Nothing
    ''' and the read throws, which is caught as False. An AvgTimePerFrame of 333,333 gives 30.00003
    ''' in Single arithmetic; 0 leaves FrameRate at 0.
    ''' </summary>
    Public Overridable Function GetVideoResolution(ByRef PixelFormat As VideoFormat) As Boolean

        Try
            PixelFormat.FrameRate = 0
            PixelFormat.Height = 0
            PixelFormat.Width = 0
            If VideoInfoHeader.AvgTimePerFrame > 0 Then
                PixelFormat.FrameRate = 10000000.0F / VideoInfoHeader.AvgTimePerFrame
            End If
            PixelFormat.Height = VideoInfoHeader.BmiHeader.Height
            PixelFormat.Width = VideoInfoHeader.BmiHeader.Width
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the recording chain on FilterGraph, not on GraphBuilder: the device is added and its
    ''' output rendered into an ASF writer for FileName, with the capture builder inserting whatever
    ''' filters lie between. It first runs GetInterfaces, so any preview graph is closed, and it
    ''' fills capabilities and SelectedCap the same way CaptureVideo does, though no format is
    ''' applied here. Record then starts and stops it through MediaControlRecorder.
    ''' </summary>
    Public Function BuildRecorderGraph(ByVal FilterName As String, ByVal FileName As String) As Boolean

        Dim hr As Integer = 0
        Dim capFilter As IBaseFilter = Nothing
        Dim pAsfWriter As IBaseFilter = Nothing

        Try
            GetInterfaces()
            _VideoCapabilities = Nothing
            _VideoCapabilities = GetFilterCapabilities(FilterName)
            If _SelectedCap Is Nothing Then
                _SelectedCap = GetFormat()
            End If
            If _SelectedCap Is Nothing AndAlso _VideoCapabilities IsNot Nothing AndAlso _VideoCapabilities.Length > 0 Then
                _SelectedCap = _VideoCapabilities(0)
            End If

            ' The recording graph is registered in the running object table; a later Play disposes
            ' this entry and registers GraphBuilder instead.
            rot = New DsROTEntry(FilterGraph)
            ' attach the filter graph to the capture graph
            hr = CaptureGraphBuilder.SetFiltergraph(CType(FilterGraph, IGraphBuilder))
            Debug.WriteLine("Attach the filter graph to the capture graph : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)


            ' Find the capture device in the System Device Enumerator and add it to the graph
            capFilter = FindCaptureDevice(FilterName)


            ' Add Capture filter to our graph.
            hr = FilterGraph.AddFilter(capFilter, "Video Capture")
            Debug.WriteLine("Add capture filter to our graph : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' Render the preview pin on the video capture filter
            ' Use this method to render a capture stream to a recording sink
            ' Create and add the ASF sink filter to the graph
            pAsfWriter = ConfigAsf(CaptureGraphBuilder, FileName)
            ' ConfigAsf shows its own message and returns Nothing on failure, and the method then
            ' returns False without calling RenderStream.
            If pAsfWriter Is Nothing Then
                Return False
            End If

            ' Nothing for category and media type lets the builder pick the device's output pin
            ' and insert any filters needed to reach the writer.
            hr = CaptureGraphBuilder.RenderStream(Nothing, Nothing, capFilter, Nothing, pAsfWriter)
            Debug.WriteLine("RenderStream : " + DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)


            ' Retrieve the media control interface (for starting/stopping graph)
            MediaControlRecorder = DirectCast(FilterGraph, IMediaControl)


            Return True
        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return False
        Finally
            ' Only the writer's local reference is released: capFilter is the wrapper
            ' SourceFilter holds, which closeinterfaces releases. The graph keeps its own
            ' references to the capture filter and the writer.
            If Not pAsfWriter Is Nothing Then
                Marshal.ReleaseComObject(pAsfWriter)
            End If
        End Try
    End Function
    ''' <summary>
    ''' SetOutputFileName creates the ASF writer, adds it to the graph and returns it with its
    ''' file sink. The writer is then configured from the fixed profile GUID. Errors are shown
    ''' and Nothing is returned.
    ''' </summary>
    Private Function ConfigAsf(ByVal capGraph As ICaptureGraphBuilder2, ByVal szOutputFileName As String) As IBaseFilter
        Dim muxFilter As IFileSinkFilter = Nothing
        Dim hr As Integer = 0
        Dim pAsfFilter As IBaseFilter = Nothing
        Try
            hr = capGraph.SetOutputFileName(MediaSubType.Asf, szOutputFileName, pAsfFilter, muxFilter)
            Debug.WriteLine("SetOutputFileName : " + DsError.GetErrorText(hr))

            ' Marshal.ThrowExceptionForHR throws only for negative results, so a failure from
            ' either call jumps to the Catch, which returns Nothing; Finally still releases the
            ' file sink, which the caller never receives.
            Marshal.ThrowExceptionForHR(hr)
            Dim ConfigAsfWriter As IConfigAsfWriter = CType(pAsfFilter, IConfigAsfWriter)
            Dim profileGuid As New Guid(&H6E2A6955UI, &H81DFUS, &H4943US, &HBA, &H50, &H68, &HA9, &H86, &HA7, &H8, &HF6)
            hr = ConfigAsfWriter.ConfigureFilterUsingProfileGuid(profileGuid)
            Debug.WriteLine("ConfigureFilterUsingProfileGuid : " + DsError.GetErrorText(hr))
            Marshal.ThrowExceptionForHR(hr)
        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return Nothing
        Finally
            If Not muxFilter Is Nothing Then
                Marshal.ReleaseComObject(muxFilter)
            End If
        End Try
        ' On success the caller receives the writer and releases this reference itself after
        ' RenderStream.
        Return pAsfFilter
    End Function

    ' It plays the video by calling
    ' the run function of mediaControl instance
    ' Sends a message to the Log Window
    ' On error displays the error message

    Public Sub Play(ByVal play As Boolean)
        ' Play(True) does nothing when State is already Running, including after Record(True),
        ' since both share CurrentState. Otherwise it sets up the video window, replaces the
        ' running object table entry with one for GraphBuilder and tries Run. Play(False) stops
        ' the preview graph unless State is already Stopped; a failing Stop goes to the Catch and
        ' leaves State unchanged.
        Dim hr As Integer = 0
        Try
            If play Then
                If Not CurrentState = PlayState.Running Then

                    SetupVideoWindow()
                    If Not rot Is Nothing Then
                        rot.Dispose()
                        rot = Nothing
                    End If

                    rot = New DsROTEntry(GraphBuilder)
                    Dim started As Boolean = False
                    ' Run is attempted up to 10 times and the loop stops at the first call
                    ' that does not throw. A return of S_FALSE, meaning the graph is still
                    ' changing state, counts as success because only negative codes throw. The
                    ' state is set to Running only when an attempt succeeded.
                    Dim count As Int32 = 10
                    ' Worked case: if the first two Run calls throw and the third succeeds, count
                    ' goes 10, 9, 8, 7 and the loop ends with started True. If all ten throw,
                    ' State stays as it was and no message box appears, because each failure is
                    ' caught inside the loop.
                    Do
                        Try
                            hr = MediaControl.Run
                            Debug.WriteLine(("Start capturing video data : " + DsError.GetErrorText(hr)))
                            DsError.ThrowExceptionForHR(hr)
                            started = True
                        Catch ex As Exception
                            Debug.WriteLine(("Start capturing video data exception: " + ex.Message))
                            started = False
                        End Try
                        count -= 1
                    Loop While count > 0 AndAlso Not started
                    If started Then CurrentState = PlayState.Running
                    Debug.WriteLine(("The currentstate : " + CurrentState.ToString))

                End If

            Else

                If Not CurrentState = PlayState.Stopped Then
                    hr = MediaControl.Stop
                    Debug.WriteLine(("Start capturing video data : " + DsError.GetErrorText(hr)))
                    DsError.ThrowExceptionForHR(hr)
                    CurrentState = PlayState.Stopped
                    Debug.WriteLine(("The currentstate : " + CurrentState.ToString))
                End If

            End If

        Catch ex As Exception

            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString)


        End Try
    End Sub
    ''' <summary>
    ''' Starts or stops the recording graph through MediaControlRecorder, so BuildRecorderGraph must
    ''' have succeeded first; otherwise the call on Nothing throws and the Catch shows the message.
    ''' Unlike Play there is no retry and no video window setup, and starting is skipped when State
    ''' is already Running, for example because the preview is playing.
    ''' </summary>
    Public Sub Record(ByVal play As Boolean)
        Dim hr As Integer = 0
        Try
            If play Then
                If Not CurrentState = PlayState.Running Then
                    hr = MediaControlRecorder.Run
                    Debug.WriteLine(("Start capturing video data : " + DsError.GetErrorText(hr)))
                    DsError.ThrowExceptionForHR(hr)
                    CurrentState = PlayState.Running
                    Debug.WriteLine(("The currentstate : " + CurrentState.ToString))

                End If

            Else

                If Not CurrentState = PlayState.Stopped Then
                    hr = MediaControlRecorder.Stop
                    Debug.WriteLine(("Start capturing video data : " + DsError.GetErrorText(hr)))
                    DsError.ThrowExceptionForHR(hr)
                    CurrentState = PlayState.Stopped
                    Debug.WriteLine(("The currentstate : " + CurrentState.ToString))
                End If

            End If

        Catch ex As Exception

            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString)


        End Try
    End Sub
    ''' <summary>
    ''' Returns a 2-by-n array: row 0 holds friendly names and row 1 the CLSID text from each
    ''' device's property bag, column j for the j-th device that passes
    ''' TestFilterSupportIAMStreamConfig. ReDim Preserve can only grow the last dimension, which is
    ''' why devices are stored by column. With three devices where the second fails the test,
    ''' columns 0 and 1 hold the first and third. Nothing is returned when no device qualifies.
    ''' </summary>
    Public Shared Function ListVideoCaptureDevice() As String(,)
        Try
            Dim DeviceList As String(,) = Nothing
            Dim j As Integer = 0

            Dim videoInputDevices As DsDevice() = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice)
            If Not videoInputDevices Is Nothing Then

                For Each device As DsDevice In videoInputDevices
                    If Not device Is Nothing Then

                        If (TestFilterSupportIAMStreamConfig(device.Name)) Then
                            If j = 0 Then
                                ReDim DeviceList(1, 0)
                            Else
                                ReDim Preserve DeviceList(1, j)
                            End If
                            DeviceList(0, j) = device.Name
                            DeviceList(1, j) = device.GetPropBagValue("CLSID")
                            j += 1
                        End If
                    End If

                Next
            End If
            Return DeviceList
        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' True once GetInterfaces has created the analyzer; it does not tell whether the analyzer is
    ''' in the graph or receiving frames.
    ''' </summary>
    Public Function isSyriliaAnalyserWorking() As Boolean
        Try
            If Not baseSYRILIAFlt Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates fresh preview and recording graphs plus the optional filters, after
    ''' closeinterfaces has stopped and released any graphs built before. Each optional filter
    ''' whose CLSID cannot be created is only logged, and its field stays Nothing. In PictureBox
    ''' mode CapturePictureBox must already be set, because its Handle receives graph
    ''' notifications.
    ''' </summary>
    Protected Sub GetInterfaces()

        Dim hr As Integer = 0

        ' A second call closes the previous graphs first, which also clears FilterName and resets
        ' State to Stopped.
        If Not GraphBuilder Is Nothing Then
            closeinterfaces()
        End If

        ' The three casts below are views of this one graph object, released separately in
        ' closeinterfaces.
        GraphBuilder = DirectCast(New FilterGraph(), IGraphBuilder)
        CaptureGraphBuilder = DirectCast(New CaptureGraphBuilder2(), ICaptureGraphBuilder2)
        MediaControl = DirectCast(GraphBuilder, IMediaControl)
        VideoWindow = DirectCast(GraphBuilder, IVideoWindow)
        MediaEventEx = DirectCast(GraphBuilder, IMediaEventEx)
        ' FilterGraph is a second, separate graph object, filled only by BuildRecorderGraph.
        FilterGraph = DirectCast(New FilterGraph(), IFilterGraph2)
        If (UseAnalyzerFilterValue) Then
            Dim analyzerType As Type = Nothing
            Dim analyzerObject As Object = Nothing
            Try
                ' GetTypeFromCLSID returns a type even for an unregistered CLSID; CreateInstance
                ' is where a missing component throws, and the Catch then leaves the analyzer
                ' fields unassigned.
                analyzerType = Type.GetTypeFromCLSID(SYRILIAInterfaceModule.CLSID_SYRILIAFilterAnalyzer)
                analyzerObject = Activator.CreateInstance(analyzerType)
                SyriliaAnalyzer = CType(analyzerObject, SYRILIAInterfaceModule.ISourcePropertiesSyrilia)
                baseSYRILIAFlt = CType(SyriliaAnalyzer, IBaseFilter)
            Catch ex As Exception
                Debug.WriteLine("Does not find SYRILIA Analyzer!")

            End Try
        Else
            SyriliaAnalyzer = Nothing
            baseSYRILIAFlt = Nothing
        End If
        Dim aviDecType As Type = Nothing
        Dim aviDecObject As Object = Nothing
        Try
            aviDecType = Type.GetTypeFromCLSID(SYRILIAInterfaceModule.CLSID_AVIDec)
            aviDecObject = Activator.CreateInstance(aviDecType)
            AViDecFlt = CType(aviDecObject, IBaseFilter)
        Catch ex As Exception
            Debug.WriteLine("Does not find AVI Decompressor!")

        End Try
        Dim RendererType As Type = Nothing
        Dim RendererObject As Object = Nothing
        Try
            RendererType = Type.GetTypeFromCLSID(SYRILIAInterfaceModule.CLSID_Renderer)
            RendererObject = Activator.CreateInstance(RendererType)
            ' The renderer object is kept under both interfaces; GetRenderStatistics reads the
            ' IQualProp view and CaptureVideo adds the IBaseFilter view.
            RendererIQualProp = CType(RendererObject, IQualProp)
            Renderer = CType(RendererObject, IBaseFilter)
        Catch ex As Exception
            Debug.WriteLine("Does not find the old video renderer!")

        End Try
        Dim RendererDirectDrawType As Type = Nothing
        Dim RendererDirectDrawObject As Object = Nothing
        Try
            RendererDirectDrawType = Type.GetTypeFromCLSID(SYRILIAInterfaceModule.CLSID_RendererVMR9)
            RendererDirectDrawObject = Activator.CreateInstance(RendererDirectDrawType)
            RendererIQualProDirectDraw = CType(RendererDirectDrawObject, IQualProp)
            RendererDirectDraw = CType(RendererDirectDrawObject, IBaseFilter)
        Catch ex As Exception
            Debug.WriteLine("Does not find the old video renderer!")

        End Try
        ' Set the window handle used to process graph events

        If _OutputType = WindowType.PictureBox Then
            ' Graph events are posted as WM_GRAPHNOTIFY to the PictureBox; its window procedure
            ' must forward them to Notify for HandleGraphEvent to drain the queue.
            hr = MediaEventEx.SetNotifyWindow(_CapturePictureBox.Handle, WM_GRAPHNOTIFY, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)
            Debug.WriteLine("I started Sub Get interfaces , the result is : " + DsError.GetErrorText(hr))
        ElseIf _OutputType = WindowType.SeparatedWindow Then
            ' In separate-window mode the owner window from the IntPtr constructor receives the
            ' events; with the constructor that takes a WindowType, Handle is still IntPtr.Zero
            ' here.
            hr = MediaEventEx.SetNotifyWindow(Me.Handle, WM_GRAPHNOTIFY, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)
            Debug.WriteLine("I started Sub Get interfaces , the result is : " + DsError.GetErrorText(hr))

        End If
    End Sub
    ''' <summary>
    ''' Enumerates video input devices and binds the first whose FriendlyName equals FilterName.
    ''' FilterName and CLSID are stored as soon as the name matches, before binding, and
    ''' SourceFilter only after a successful bind; if binding fails the loop moves on, so a later
    ''' device with the same name can still be bound. Returns Nothing when nothing binds; errors
    ''' show a message and return Nothing.
    ''' </summary>
    Public Overridable Function FindCaptureDevice(ByVal FilterName As String) As IBaseFilter
        Try


            ' Start the Sub FindCaptureDevice
            Debug.WriteLine("Start the Sub FindCaptureDevice")

            Dim hr As Integer = 0
            Dim devices As ComTypes.IEnumMoniker = Nothing
            ' One-element array: each Next call fetches a single moniker, and 0 (S_OK) means one
            ' was returned.
            Dim moniker As ComTypes.IMoniker() = New ComTypes.IMoniker(0) {}
            Dim source As Object = Nothing


            ' Create the System Device Enumerator
            Dim devEnum As ICreateDevEnum = DirectCast(New CreateDevEnum(), ICreateDevEnum)


            ' Create an enumerator for the video capture devices
            hr = devEnum.CreateClassEnumerator(FilterCategory.VideoInputDevice, devices, CDef.None)
            Debug.WriteLine(("Create an enumerator for the video capture devices : " + DsError.GetErrorText(hr)))

            DsError.ThrowExceptionForHR(hr)
            Marshal.ReleaseComObject(devEnum)

            If devices Is Nothing Then
                Throw New System.ApplicationException("No video capture device was detected.\r\n\r\n" + "This sample requires a video capture device, such as a USB WebCam,\r\n" + "to be installed and working properly.  The sample will now close.")
            End If

            Dim found As Boolean = False
            ' And evaluates both sides, so after a match Next is still called once more before Not
            ' found ends the loop.
            Do While devices.[Next](moniker.Length, moniker, IntPtr.Zero) = 0 And Not found
                ' Get a reference to the interface.
                Dim interfaceId As Guid = GetType(IBaseFilter).GUID
                Dim objid As Object = Nothing
                Dim propBag As IPropertyBag = Nothing
                Dim bagId As Guid = GetType(IPropertyBag).GUID
                ' The property bag gives the device's FriendlyName and CLSID without creating the
                ' filter; only a matching device is bound to an IBaseFilter.
                moniker(0).BindToStorage(Nothing, Nothing, bagId, objid)
                propBag = DirectCast(objid, IPropertyBag)
                If Not propBag Is Nothing Then
                    Dim v As Object = ""

                    hr = propBag.Read("FriendlyName", v, Nothing)
                    If (hr <> 0) Then
                        Debug.WriteLine(("Error in getting filter name : " + DsError.GetErrorText(hr)))
                    End If
                    ' String = follows the module's Option Compare setting, so under the default
                    ' Binary setting the name must match case for case.
                    If CStr(v) = FilterName Then
                        _FilterName = FilterName
                        v = ""

                        hr = propBag.Read("CLSID", v, Nothing)
                        If (hr <> 0) Then
                            Debug.WriteLine(("Error in getting filter CLSID : " + DsError.GetErrorText(hr)))
                        End If
                        CLSID = New Guid(CStr(v))
                        Try
                            moniker(0).BindToObject(Nothing, Nothing, interfaceId, source)
                            found = True
                        Catch ex As Exception
                            Debug.WriteLine(("Error in BindToObject : " + DsError.GetErrorText(hr)))
                            found = False
                        End Try
                        If found Then
                            SourceFilter = DirectCast(source, IBaseFilter)
                        End If
                    End If
                End If
                propBag = Nothing
                ' The bag object is released on every pass, matched or not.
                Marshal.ReleaseComObject(objid)
            Loop

            ' Release COM objects
            If Not moniker(0) Is Nothing Then
                ' Only the moniker left in the array after the loop is released here.
                Marshal.ReleaseComObject(moniker(0))
            End If
            If Not devices Is Nothing Then
                Marshal.ReleaseComObject(devices)
            End If

            Return DirectCast(source, IBaseFilter)

        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shared twin of FindCaptureDevice with the same matching and binding, but it stores nothing
    ''' in instance fields, so GetFilterCapabilities and TestFilterSupportIAMStreamConfig can use it
    ''' without changing SourceFilter, FilterName or CLSID.
    ''' </summary>
    Public Shared Function FindCapDevice(ByVal FilterName As String) As IBaseFilter
        Try


            ' Start the Sub FindCaptureDevice
            Debug.WriteLine("Start the Sub FindCaptureDevice")

            Dim hr As Integer = 0
            Dim devices As ComTypes.IEnumMoniker = Nothing
            Dim moniker As ComTypes.IMoniker() = New ComTypes.IMoniker(0) {}
            Dim source As Object = Nothing


            ' Create the System Device Enumerator
            Dim devEnum As ICreateDevEnum = DirectCast(New CreateDevEnum(), ICreateDevEnum)


            ' Create an enumerator for the video capture devices
            hr = devEnum.CreateClassEnumerator(FilterCategory.VideoInputDevice, devices, CDef.None)
            Debug.WriteLine(("Create an enumerator for the video capture devices : " + DsError.GetErrorText(hr)))

            DsError.ThrowExceptionForHR(hr)
            Marshal.ReleaseComObject(devEnum)

            If devices Is Nothing Then
                Throw New System.ApplicationException("No video capture device was detected.\r\n\r\n" + "This sample requires a video capture device, such as a USB WebCam,\r\n" + "to be installed and working properly.  The sample will now close.")
            End If

            Dim found As Boolean = False
            Do While devices.[Next](moniker.Length, moniker, IntPtr.Zero) = 0 And Not found
                ' Get a reference to the interface.
                Dim interfaceId As Guid = GetType(IBaseFilter).GUID
                Dim objid As Object = Nothing
                Dim propBag As IPropertyBag = Nothing
                Dim bagId As Guid = GetType(IPropertyBag).GUID
                moniker(0).BindToStorage(Nothing, Nothing, bagId, objid)
                propBag = DirectCast(objid, IPropertyBag)
                If Not propBag Is Nothing Then
                    Dim v As Object = ""

                    hr = propBag.Read("FriendlyName", v, Nothing)
                    If (hr <> 0) Then
                        Debug.WriteLine(("Error in getting filter name : " + DsError.GetErrorText(hr)))
                    End If
                    If CStr(v) = FilterName Then

                        Try
                            moniker(0).BindToObject(Nothing, Nothing, interfaceId, source)
                            found = True
                        Catch ex As Exception
                            Debug.WriteLine(("Error in BindToObject : " + DsError.GetErrorText(hr)))
                            found = False
                        End Try

                    End If
                End If
                propBag = Nothing
                Marshal.ReleaseComObject(objid)
            Loop

            ' Release COM objects
            If Not moniker(0) Is Nothing Then
                Marshal.ReleaseComObject(moniker(0))
            End If
            If Not devices Is Nothing Then
                Marshal.ReleaseComObject(devices)
            End If

            Return DirectCast(source, IBaseFilter)

        Catch ex As Exception
            MessageBox.Show("An unrecoverable error has occurred." + "With error : " + ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Hands the video window to its owner as a child window, raises OnWindowSizeRequested so the
    ''' host can position it with VideoWindowResized, and only then makes it visible. In PictureBox
    ''' mode with no control set it shows a message and returns before showing the window. Play
    ''' calls it before its Run attempts.
    ''' </summary>
    Public Sub SetupVideoWindow()
        Dim hr As Integer = 0

        ' Set the video window to be a child of the main window

        If _OutputType = WindowType.SeparatedWindow Then
            hr = VideoWindow.put_Owner(Handle)
            DsError.ThrowExceptionForHR(hr)

            ' Set video window style
            hr = VideoWindow.put_WindowStyle((WindowStyle.Child Or WindowStyle.ClipChildren))
            DsError.ThrowExceptionForHR(hr)

            RaiseEvent OnWindowSizeRequested(Me)
        ElseIf _OutputType = WindowType.PictureBox Then
            If CapturePictureBox Is Nothing Then
                MsgBox("The capturebox is not defined yet")
                Return
            End If
            hr = VideoWindow.put_Owner(CapturePictureBox.Handle)
            DsError.ThrowExceptionForHR(hr)

            ' Set video window style
            hr = VideoWindow.put_WindowStyle((WindowStyle.Child Or WindowStyle.ClipChildren))
            DsError.ThrowExceptionForHR(hr)
            RaiseEvent OnWindowSizeRequested(Me)
        End If

        ' Make the video window visible, now that it is properly positioned
        hr = VideoWindow.put_Visible(OABool.True)
        DsError.ThrowExceptionForHR(hr)

    End Sub

    ''' <summary>
    ''' Runs the same first steps as closeinterfaces, raising the event, stopping, detaching the
    ''' notify window and video owner and disposing the running object table entry, but releases
    ''' nothing, so the interfaces stay usable. The capture pin is then disconnected through
    ''' FilterGraph, the recording graph object, not through GraphBuilder.
    ''' </summary>
    Public Overridable Sub DisconnectTheGraph()
        _FilterName = ""
        RaiseEvent OnGraphBuilded(Me, False)
        If Not MediaControl Is Nothing Then
            MediaControl.StopWhenReady()
        End If
        CurrentState = PlayState.Stopped


        ' Relinguish ownership (IMPORTANT!) after hiding video window


        If Not MediaEventEx Is Nothing Then
            MediaEventEx.SetNotifyWindow(IntPtr.Zero, WM_GRAPHNOTIFY, IntPtr.Zero)
        End If

        If Not VideoWindow Is Nothing Then
            VideoWindow.put_Visible(OABool.False)
            VideoWindow.put_Owner(IntPtr.Zero)

        End If
        If Not rot Is Nothing Then
            rot.Dispose()
            rot = Nothing
        End If
        FilterGraph.Disconnect(Me.PinInput)
    End Sub
    ''' <summary>
    ''' Tears down in an order that matters: the graph is stopped and the notify window and video
    ''' owner are detached while the interfaces are still alive, then every COM reference is
    ''' released and set to Nothing. Those Nothing values are what GetInterfaces, isGraphBuilded and
    ''' the Is Nothing checks elsewhere rely on. Setting CurrentState may raise OnGraphStateChanged,
    ''' after OnGraphBuilded with False.
    ''' </summary>
    Public Overridable Sub closeinterfaces()
        _FilterName = ""
        RaiseEvent OnGraphBuilded(Me, False)
        If Not MediaControl Is Nothing Then
            MediaControl.StopWhenReady()
        End If
        CurrentState = PlayState.Stopped


        ' Relinguish ownership (IMPORTANT!) after hiding video window


        If Not MediaEventEx Is Nothing Then
            MediaEventEx.SetNotifyWindow(IntPtr.Zero, WM_GRAPHNOTIFY, IntPtr.Zero)
        End If

        If Not VideoWindow Is Nothing Then
            VideoWindow.put_Visible(OABool.False)
            VideoWindow.put_Owner(IntPtr.Zero)

        End If
        If Not rot Is Nothing Then
            rot.Dispose()
            rot = Nothing
        End If
        If Not FilterGraph Is Nothing Then
            Marshal.ReleaseComObject(FilterGraph)
            FilterGraph = Nothing
        End If

        If Not MediaControl Is Nothing Then
            Marshal.ReleaseComObject(MediaControl)
            MediaControl = Nothing
        End If
        If Not MediaEventEx Is Nothing Then
            Marshal.ReleaseComObject(MediaEventEx)
            MediaEventEx = Nothing
        End If
        If Not VideoWindow Is Nothing Then
            Marshal.ReleaseComObject(VideoWindow)
            VideoWindow = Nothing
        End If

        If Not GraphBuilder Is Nothing Then
            Marshal.ReleaseComObject(GraphBuilder)
            GraphBuilder = Nothing
        End If

        If Not CaptureGraphBuilder Is Nothing Then
            Marshal.ReleaseComObject(CaptureGraphBuilder)
            CaptureGraphBuilder = Nothing
        End If
        ' ConfigStreamCaps is a cast of PinInput, and both are released in this method.
        If Not ConfigStreamCaps Is Nothing Then
            Marshal.ReleaseComObject(ConfigStreamCaps)
            ConfigStreamCaps = Nothing
        End If
        If Not MediaControlRecorder Is Nothing Then
            Marshal.ReleaseComObject(MediaControlRecorder)
            MediaControlRecorder = Nothing
        End If


        If Not baseGrabFlt Is Nothing Then
            Marshal.ReleaseComObject(baseGrabFlt)
            baseGrabFlt = Nothing
        End If

        If Not sampGrabber Is Nothing Then
            Marshal.ReleaseComObject(sampGrabber)
            sampGrabber = Nothing
        End If


        If Not baseSYRILIAFlt Is Nothing Then
            Marshal.ReleaseComObject(baseSYRILIAFlt)
            baseSYRILIAFlt = Nothing
        End If

        If Not AViDecFlt Is Nothing Then
            Marshal.ReleaseComObject(AViDecFlt)
            AViDecFlt = Nothing
        End If


        If Not Renderer Is Nothing Then
            Marshal.ReleaseComObject(Renderer)
            Renderer = Nothing
        End If
        If Not RendererIQualProp Is Nothing Then
            Marshal.ReleaseComObject(RendererIQualProp)
            RendererIQualProp = Nothing
        End If
        If Not RendererDirectDraw Is Nothing Then
            Marshal.ReleaseComObject(RendererDirectDraw)
            RendererDirectDraw = Nothing
        End If
        If Not RendererIQualProDirectDraw Is Nothing Then
            Marshal.ReleaseComObject(RendererIQualProDirectDraw)
            RendererIQualProDirectDraw = Nothing
        End If


        If Not SyriliaAnalyzer Is Nothing Then
            Marshal.ReleaseComObject(SyriliaAnalyzer)
            SyriliaAnalyzer = Nothing
        End If


        If Not videoRendererFilter Is Nothing Then
            Marshal.ReleaseComObject(videoRendererFilter)
            videoRendererFilter = Nothing
        End If

        If Not AVIDecompressorFilter Is Nothing Then
            Marshal.ReleaseComObject(AVIDecompressorFilter)
            AVIDecompressorFilter = Nothing
        End If

        If Not ColorSpaceConverterFilter Is Nothing Then
            Marshal.ReleaseComObject(ColorSpaceConverterFilter)
            ColorSpaceConverterFilter = Nothing
        End If
        If Not SourceFilter Is Nothing Then
            Marshal.ReleaseComObject(SourceFilter)
            SourceFilter = Nothing
        End If

        If Not PinInput Is Nothing Then
            Marshal.ReleaseComObject(PinInput)
            PinInput = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Shows the property page of videoRendererFilter, or of Renderer when that is Nothing; with
    ''' neither, PropertyPage receives Nothing. There is no Try, so a filter without
    ''' ISpecifyPropertyPages makes the cast throw to the caller, and the result is True whenever
    ''' the method returns.
    ''' </summary>
    Public Function ShowRendererPropertyPage(ByVal o As Control) As Boolean
        Dim specialPages As ISpecifyPropertyPages = Nothing

        Dim propertyPageTitle As String = ""


        If Not videoRendererFilter Is Nothing Then

            ' videoRendererFilter has priority to Renderer
            specialPages = DirectCast(videoRendererFilter, ISpecifyPropertyPages)


            ' Get the title of the property page of the filter to use
            propertyPageTitle = "Video Renderer"


        Else

            If Not Renderer Is Nothing Then

                ' videoRendererFilter hasn't been used first to the builgraph function
                specialPages = DirectCast(Renderer, ISpecifyPropertyPages)


                ' Get the title of the property page of the filter to use
                propertyPageTitle = "Video Renderer"


            End If
        End If


        ' Create a new instance of the corresponding PropertyPage class
        ' and display it
        Dim propertyPage As PropertyPage = New PropertyPage(propertyPageTitle, specialPages)
        If Not (propertyPage Is Nothing) Then

            propertyPage.show(o)
            propertyPage.Dispose()

        End If
        Return True
    End Function
    ''' <summary>
    ''' The cast is the test: it throws InvalidCastException when the filter lacks
    ''' ISpecifyPropertyPages, which the Catch turns into False, so True means the interface is
    ''' present, not that any page will open.
    ''' </summary>
    Public Function isRendererHasPropertyPage() As Boolean
        Dim specialPages As ISpecifyPropertyPages = Nothing
        Try
            If Not videoRendererFilter Is Nothing Then

                ' videoRendererFilter has priority to Renderer
                specialPages = DirectCast(videoRendererFilter, ISpecifyPropertyPages)
                specialPages = Nothing
                Return True

            Else

                If Not Renderer Is Nothing Then

                    ' videoRendererFilter hasn't been used first to the builgraph function
                    specialPages = DirectCast(Renderer, ISpecifyPropertyPages)
                    specialPages = Nothing
                    Return True

                End If
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Shows the device filter's pages; every path that does not throw returns True, even with no
    ''' SourceFilter, in which case PropertyPage receives Nothing.
    ''' </summary>
    Public Function ShowsourcePropertyPage(ByVal o As Control) As Boolean
        Try
            Dim specialPages As ISpecifyPropertyPages = Nothing

            Dim propertyPageTitle As String = ""


            If Not SourceFilter Is Nothing Then

                specialPages = DirectCast(SourceFilter, ISpecifyPropertyPages)


                ' Get the title of the property page of the filter to use
                propertyPageTitle = "Video Renderer"


            End If


            ' Create a new instance of the corresponding PropertyPage class
            ' and display it
            Dim propertyPage As PropertyPage = New PropertyPage(propertyPageTitle, specialPages)
            If Not (propertyPage Is Nothing) Then

                propertyPage.show(o)
                propertyPage.Dispose()

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Tests the device filter by casting it and building then disposing a PropertyPage; a cast or
    ''' construction failure gives False through the Catch.
    ''' </summary>
    Public Function isSourceHasPropertyPage() As Boolean
        Try
            Dim propertyPageTitle As String = ""


            If Not SourceFilter Is Nothing Then

                Dim specialPages As ISpecifyPropertyPages = DirectCast(SourceFilter, ISpecifyPropertyPages)


                ' Get the title of the property page of the filter to use
                propertyPageTitle = "Video Renderer"


                ' Create a new instance of the corresponding PropertyPage class
                Dim propertyPage As PropertyPage = New PropertyPage(propertyPageTitle, specialPages)
                If Not (propertyPage Is Nothing) Then
                    propertyPage.Dispose()
                    specialPages = Nothing
                    propertyPage = Nothing
                    Return True
                End If
                Return False

            Else
                Return False

            End If

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Shows the pages of PinInput, the capture output pin, with the same flow as
    ''' ShowsourcePropertyPage.
    ''' </summary>
    Public Function ShowpinPropertyPage(ByVal o As Control) As Boolean
        Try
            Dim specialPages As ISpecifyPropertyPages = Nothing

            Dim propertyPageTitle As String = ""


            If Not PinInput Is Nothing Then

                specialPages = DirectCast(PinInput, ISpecifyPropertyPages)


                ' Get the title of the property page of the filter to use
                propertyPageTitle = "Video Renderer"


            End If


            ' Create a new instance of the corresponding PropertyPage class
            ' and display it
            Dim propertyPage As PropertyPage = New PropertyPage(propertyPageTitle, specialPages)
            If Not (propertyPage Is Nothing) Then

                propertyPage.show(o)
                propertyPage.Dispose()

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same test as isSourceHasPropertyPage, applied to PinInput.
    ''' </summary>
    Public Function isPinHasPropertyPage() As Boolean
        Try
            Dim propertyPageTitle As String = ""


            If Not PinInput Is Nothing Then

                Dim specialPages As ISpecifyPropertyPages = DirectCast(PinInput, ISpecifyPropertyPages)


                ' Get the title of the property page of the filter to use
                propertyPageTitle = "Video Renderer"


                ' Create a new instance of the corresponding PropertyPage class
                Dim propertyPage As PropertyPage = New PropertyPage(propertyPageTitle, specialPages)
                If Not (propertyPage Is Nothing) Then
                    specialPages = Nothing
                    propertyPage.Dispose()
                    propertyPage = Nothing
                    Return True
                End If
                Return False

            Else
                Return False

            End If

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Starts or stops the preview graph without the window setup and retries of Play. The value
    ''' returned by Run is stored but not tested, and State becomes Running once the call returns;
    ''' stopping always calls StopWhenReady and sets Stopped, even when State is already Stopped.
    ''' </summary>
    Public Sub ChangePreviewState(ByVal showVideo As Boolean)
        Dim hr As Integer = 0

        ' If the media control interface isn't ready, don't call it
        If MediaControl Is Nothing Then
            Debug.WriteLine("MediaControl is nothing")
            Return
        End If

        If showVideo Then
            If Not CurrentState = PlayState.Running Then
                ' Start previewing video data
                Debug.WriteLine("Start previewing video data")
                hr = MediaControl.Run()
                CurrentState = PlayState.Running
            End If
        Else
            ' Stop previewing video data
            Debug.WriteLine("Stop previewing video data")
            hr = MediaControl.StopWhenReady()
            CurrentState = PlayState.Stopped
        End If

    End Sub

    ''' <summary>
    ''' Positions the video window inside its owner's client area. In PictureBox mode nothing
    ''' happens until GetInterfaces has created VideoWindow; in separate-window mode VideoWindow
    ''' must already exist.
    ''' </summary>
    Public Sub VideoWindowResized(ByVal left As Integer, ByVal top As Integer, ByVal Width As Integer, ByVal Height As Integer)

        ' Resize the video preview window to match owner window size
        If _OutputType = WindowType.PictureBox AndAlso Not VideoWindow Is Nothing Then

            ' Position video window in client rect of preview control

            VideoWindow.SetWindowPosition(left, top, Width, Height)

        ElseIf _OutputType = WindowType.SeparatedWindow Then


            ' Position video window in client rect of owner window
            VideoWindow.SetWindowPosition(left, top, Width, Height)


        End If

    End Sub

    ''' <summary>
    ''' Drains every queued graph event with a zero timeout and frees each event's parameters; the
    ''' events are not acted on. An exception ends the drain without notice, leaving any remaining
    ''' events queued.
    ''' </summary>
    Private Sub HandleGraphEvent()
        Dim hr As Integer = 0
        Dim evCode As EventCode
        Dim evParam1 As Integer
        Dim evParam2 As Integer
        Try
            If MediaEventEx Is Nothing Then
                Return
            End If
            While MediaEventEx.GetEvent(evCode, evParam1, evParam2, 0) = 0

                ' Free memory associated with callback, since we're not using it
                hr = MediaEventEx.FreeEventParams(evCode, evParam1, evParam2)
                DsError.ThrowExceptionForHR(hr)

            End While
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Meant to be called from the host window's WndProc. WM_GRAPHNOTIFY drains the event queue,
    ''' and every message, that one included, is passed on to the video window through
    ''' NotifyOwnerMessage. WParam and LParam go through ToInt32, which throws for values outside 32
    ''' bits; the Catch then drops that message for the video window only.
    ''' </summary>
    Public Sub Notify(ByRef m As Message)
        Select Case m.Msg
            Case WM_GRAPHNOTIFY
                HandleGraphEvent()
                Exit Select
        End Select

        Try
            If Not VideoWindow Is Nothing Then
                VideoWindow.NotifyOwnerMessage(m.HWnd, m.Msg, CType(m.WParam.ToInt32(), IntPtr), CType(m.LParam.ToInt32(), IntPtr))
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
