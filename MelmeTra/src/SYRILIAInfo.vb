' Caches identification and live video status for one device at a fixed path, and exposes it
' through read-only properties and change events. The constructor connects at once, and the attach
' and disconnect handlers keep the connection flag current. The three Refresh methods query the
' device and update the cache. Each Refresh method holds the shared mutex for its whole query, so
' refreshes from different threads run one at a time, and each raises its change event only when a
' cached value actually differs. RefreshVideoInfo chooses its read path from the video processor
' major version cached by RefreshVersionInfo, so version info should be refreshed first on each
' connection.
Imports VBLibraries.Utils.BaseUtility

Partial Public Class SYRILIAInfo

#Region ":: Constants"
    ''' <summary>
    ''' Returned by the version-string properties in place of a version whenever the matching part
    ''' was not detected.
    ''' </summary>
    Public Const DEVICE_NOT_DETECTED As String = "Device Not Detected"
#End Region

#Region ":: Public Structures"
    ''' <summary>
    ''' Snapshot of one input format; being a structure, VideoFormatDetected hands callers a copy,
    ''' so changing it never touches the cached value.
    ''' </summary>
    Public Structure VideoFormat
        Dim Height As Long
        Dim Width As Long
        Dim FrameRate As Single
        ''' <summary>
        ''' True when the lock field of the register read was non-zero.
        ''' </summary>
        Dim Locked As Boolean

        Public Sub New(ByVal Height As Long, ByVal Width As Long, ByVal FrameRate As Single, ByVal Locked As Boolean)
            Me.Height = Height
            Me.Width = Width
            Me.FrameRate = FrameRate
            Me.Locked = Locked
        End Sub
    End Structure
#End Region

#Region ":: Events"
    ''' <summary>
    ''' Raised from RefreshVersionInfo on the calling thread while the mutex is still held, and only
    ''' when a detected flag, a version or the processor status changed.
    ''' </summary>
    Public Event OnVersionInfoChanged(ByVal Sender As Object)
    ''' <summary>
    ''' Raised from RefreshVideoInfo under the same rule, for input detection and any field of the
    ''' cached format.
    ''' </summary>
    Public Event OnVideoInfoChanged(ByVal Sender As Object)
    ''' <summary>
    ''' Carries the exception text of any failure caught inside a Refresh method.
    ''' </summary>
    Public Event OnError(ByVal Sender As Object, ByVal ErrorDescription As String)
#End Region

#Region ":: Private Members"
    'Misc
    Private MyMutex As System.Threading.Mutex
    ''' <summary>
    ''' Set from Connect by the constructor and the attach handler, and cleared by the disconnect
    ''' handler; every retry loop rechecks it, so a disconnect ends the loop at its next pass.
    ''' </summary>
    Private _isConnected As Boolean
    ''' <summary>
    ''' When True, a device attach triggers a reconnect while disconnected; the constructor sets it
    ''' True.
    ''' </summary>
    Private _AutoConnect As Boolean

    'Device Info
    Private _DevicePathName As String

    'Configuration Info
    Private _FluidTechnologyEnabled As Boolean
    ''' <summary>
    ''' The configuration flags are only stored here; they reach the device when RefreshConfigInfo
    ''' packs them into one register byte.
    ''' </summary>
    Private _PatternEnabled As Boolean
    Private _PatternIs720P As Boolean
    Private _PaternRotating As Boolean
    Private _PatternColorSwap As Boolean

    'Version Info
    Private _EDIDDetected As Boolean
    ''' <summary>
    ''' Reset to 0 together with _EDIDDetected whenever a refresh finds the device disconnected.
    ''' </summary>
    Private _EDIDVersion As Byte

    Private _USB3ControllerDetected As Boolean
    Private _USB3ControllerVersion As version

    Private _VideoProcessorDetected As Boolean
    Private _VideoProcessorVersion As version

    'Video Info
    Private _VideoInputDetected As Boolean
    ''' <summary>
    ''' Overwritten field by field rather than replaced, with Locked following the same
    ''' compare-and-copy rule as the other fields.
    ''' </summary>
    Private _VideoFormatDetected As VideoFormat
    ''' <summary>
    ''' Set only by the processor status query in RefreshVersionInfo; it picks the Ok or In Error
    ''' suffix in VideoProcessorVersionString.
    ''' </summary>
    Private _VideoProcessorStatusIsOK As Boolean
#End Region

#Region ":: Properties"
    Public ReadOnly Property isConnected() As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    Public ReadOnly Property DevicePathName() As String
        Get
            Return _DevicePathName
        End Get
    End Property

    Public Property FluidTechnologyEnabled() As Boolean
        Get
            Return _FluidTechnologyEnabled
        End Get
        Set(ByVal value As Boolean)
            _FluidTechnologyEnabled = value
        End Set
    End Property

    Public Property PatternEnabled() As Boolean
        Get
            Return _PatternEnabled
        End Get
        Set(ByVal value As Boolean)
            _PatternEnabled = value
        End Set
    End Property

    Public Property PatternIs720P() As Boolean
        Get
            Return _PatternIs720P
        End Get
        Set(ByVal value As Boolean)
            _PatternIs720P = value
        End Set
    End Property

    Public Property PaternRotating() As Boolean
        Get
            Return _PaternRotating
        End Get
        Set(ByVal value As Boolean)
            _PaternRotating = value
        End Set
    End Property

    Public Property PatternColorSwap() As Boolean
        Get
            Return _PatternColorSwap
        End Get
        Set(ByVal value As Boolean)
            _PatternColorSwap = value
        End Set
    End Property

    Public ReadOnly Property EDIDDetected() As Boolean
        Get
            Return _EDIDDetected
        End Get
    End Property

    Public ReadOnly Property EDIDVersion() As Byte
        Get
            Return _EDIDVersion
        End Get
    End Property

    ''' <summary>
    ''' Gives the decimal version only while detected; otherwise the not-detected text.
    ''' </summary>
    Public ReadOnly Property EDIDVersionString() As String
        Get
            If _EDIDDetected = True Then
                Return _EDIDVersion.ToString
            Else
                Return DEVICE_NOT_DETECTED
            End If
        End Get
    End Property

    Public ReadOnly Property USB3ControllerDetected() As Boolean
        Get
            Return _USB3ControllerDetected
        End Get
    End Property

    Public ReadOnly Property USB3ControllerVersion() As version
        Get
            Return _USB3ControllerVersion
        End Get
    End Property

    Public ReadOnly Property USB3ControllerVersionString() As String
        Get
            If _USB3ControllerDetected = True Then
                ' Shows major and minor only, e.g. major 1 and minor 2 give 1.2.
                Return String.Format("{0}.{1}", _USB3ControllerVersion.Major, _USB3ControllerVersion.Minor)
            Else
                Return DEVICE_NOT_DETECTED
            End If
        End Get
    End Property

    Public ReadOnly Property VideoProcessorDetected() As Boolean
        Get
            Return _VideoProcessorDetected
        End Get
    End Property

    Public ReadOnly Property VideoProcessorVersion() As version
        Get
            Return _VideoProcessorVersion
        End Get
    End Property

    Public ReadOnly Property VideoProcessorVersionString() As String
        Get
            If _VideoProcessorDetected = True Then
                ' The status suffix is added only when the processor itself was detected; an
                ' undetected processor shows the not-detected text whatever its status flag.
                If _VideoProcessorStatusIsOK = True Then
                    Return String.Format("{0}.{1} (Ok)", _VideoProcessorVersion.Major, _VideoProcessorVersion.Minor)
                Else
                    Return String.Format("{0}.{1} (In Error)", _VideoProcessorVersion.Major, _VideoProcessorVersion.Minor)
                End If
            Else
                Return DEVICE_NOT_DETECTED
            End If
        End Get
    End Property

    Public ReadOnly Property VideoInputDetected() As Boolean
        Get
            Return _VideoInputDetected
        End Get
    End Property

    Public ReadOnly Property VideoFormatDetected() As VideoFormat
        Get
            Return _VideoFormatDetected
        End Get
    End Property

    Public ReadOnly Property VideoProcessorStatusIsOK() As Boolean
        Get
            Return _VideoProcessorStatusIsOK
        End Get
    End Property
#End Region

#Region ":: SYRILIA Public Members"
    ''' <summary>
    ''' Connects to the unit at DevicePathName, and connects again whenever it comes back.
    ''' </summary>
    Public Sub New(ByVal DevicePathName As String)
        InitializeComponent()
        ' Unnamed and not initially owned, so it only serializes the Refresh methods of this
        ' instance.
        MyMutex = New System.Threading.Mutex()
        _DevicePathName = DevicePathName
        ' Set before Connect so that, if this first attempt fails, a later attach event can still
        ' connect.
        _AutoConnect = True
        ' Until this is True the Refresh methods send nothing and only clear the cached values.
        _isConnected = Connect(DevicePathName)
    End Sub

    ''' <summary>
    ''' Closes the connection before disposing the mutex; MyMutex is then Nothing, so a later
    ''' Refresh call fails at WaitOne, outside its Try, and the exception reaches the caller.
    ''' </summary>
    Public Sub Terminate()
        CloseConnection()

        MyMutex.Close()
        MyMutex = Nothing

        MyBase.Terminate()
    End Sub

    Private Sub SYRILIAInfo_OnDeviceAttached(ByVal Sender As Object, ByVal Device As String) Handles MyBase.OnDeviceAttached
        ' Reconnects only when auto-connect is on and no connection is live, so repeated attach
        ' events do not reconnect an open device.
        If _AutoConnect = True AndAlso _isConnected = False Then
            _isConnected = Connect(_DevicePathName, False)
        End If

    End Sub

    Private Sub SYRILIAInfo_OnDeviceDisconnected(ByVal Sender As Object, ByVal Device As String) Handles MyBase.OnDeviceDisconnected
        ' Only clears the flag; cached values stay until the next Refresh call zeroes them and
        ' raises the change events.
        _isConnected = False
    End Sub

    ''' <summary>
    ''' Packs the configuration flags into one byte and writes it as register 0 with setting 0;
    ''' nothing is sent while disconnected.
    ''' </summary>
    Public Sub RefreshConfigInfo()
        ' Waits before entering the Try, so the Finally only releases a mutex this thread actually
        ' owns.
        MyMutex.WaitOne()
        Try
            Dim ErrorCode As HIDCommand.ErrorCode

            Dim DataRegister As Byte
            Dim RegisterSetting As Byte
            Dim RegisterValue As Byte

            Try
                If _isConnected = False Then
                    ' Exit Try still runs the outer Finally, so the mutex is released on this
                    ' early exit.
                    Exit Try
                End If

                'There are initialized
                DataRegister = 0
                RegisterSetting = 0
                RegisterValue = 0

                'SET FPGA registers
                If _FluidTechnologyEnabled = False Then
                    ' The fluid bit is inverted, set when the feature is disabled. For example,
                    ' fluid enabled with the pattern enabled and rotating gives 0x01 Or 0x04 =
                    ' 0x05, while every flag False gives 0x20.
                    RegisterValue = RegisterValue Or CByte(&H20)
                End If
                If _PatternEnabled = True Then
                    RegisterValue = RegisterValue Or CByte(&H1)
                End If
                If _PatternIs720P = True Then
                    RegisterValue = RegisterValue Or CByte(&H2)
                End If
                If _PaternRotating = True Then
                    RegisterValue = RegisterValue Or CByte(&H4)
                End If
                If _PatternColorSwap = True Then
                    RegisterValue = RegisterValue Or CByte(&H8)
                End If
                ErrorCode = SetFPGARegister(DataRegister, RegisterSetting, RegisterValue)
            Catch ex As Exception
                RaiseEvent OnError(Me, ex.ToString)
            End Try
        Finally
            ' Runs on every exit path, including exceptions and the early exit.
            MyMutex.ReleaseMutex()
            'Locking cleanup
        End Try

    End Sub

    ''' <summary>
    ''' Queries the USB3 controller version, video processor version, processor status and EDID
    ''' version in that order, each with its own retry loop. It then commits each difference to the
    ''' cache and raises OnVersionInfoChanged at most once per call.
    ''' </summary>
    Public Sub RefreshVersionInfo()
        ' Detected flags start False, so a query that never ends with ACK leaves its part cached
        ' as not detected.
        Dim EDIDDetected As Boolean = False
        Dim EDIDVersion As Byte = 0

        Dim USB3ControllerDetected As Boolean = False
        Dim USB3ControllerVersion As New version(0, 0)

        Dim VideoProcessorDetected As Boolean = False
        Dim VideoProcessorVersion As New version(0, 0)

        ' Stays False unless the status query sets it, in which case the cached status becomes not
        ' OK.
        Dim VideoProcessorIsOK As Boolean = False
        Dim ConfigChanged As Boolean = False

        MyMutex.WaitOne()
        Try
            Dim Retry As Integer
            Dim ErrorCode As HIDCommand.ErrorCode

            Try
                Retry = 0
                ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION

                ' While disconnected every cached version value is zeroed, and the event fires
                ' only if at least one was not already zero, so repeated refreshes after a
                ' disconnect stay silent.
                If _isConnected = False Then
                    If _EDIDDetected = True OrElse _EDIDVersion <> 0 Then
                        ConfigChanged = True
                    End If
                    _EDIDDetected = False
                    _EDIDVersion = 0

                    If _USB3ControllerDetected = True OrElse _USB3ControllerVersion.Major <> 0 OrElse _USB3ControllerVersion.Minor <> 0 Then
                        ConfigChanged = True
                    End If
                    _USB3ControllerDetected = False
                    _USB3ControllerVersion.Major = 0
                    _USB3ControllerVersion.Minor = 0

                    If _VideoProcessorDetected = True OrElse _VideoProcessorVersion.Major <> 0 OrElse _VideoProcessorVersion.Minor <> 0 Then
                        ConfigChanged = True
                    End If
                    _VideoProcessorDetected = False
                    _VideoProcessorVersion.Major = 0
                    _VideoProcessorVersion.Minor = 0

                    If _VideoProcessorStatusIsOK = True Then
                        ConfigChanged = True
                    End If
                    _VideoProcessorStatusIsOK = False

                    If ConfigChanged = True Then
                        RaiseEvent OnVersionInfoChanged(Me)
                    End If

                    Exit Try
                End If

                ' Up to three counted attempts, waiting 50 ms after each non-ACK reply; a BUSY
                ' reply does not use an attempt, so polling continues for as long as the device
                ' answers BUSY and stays connected. For example, replies BUSY, a failure, then ACK
                ' leave Retry at 3, 2 and 1 and end with ACK.
                Retry = 3
                ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                    ErrorCode = GetUSB3ControllerVersion(USB3ControllerVersion)
                    If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then
                        Time.Wait(50)
                    End If
                    If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                End While
                ' Detection means only that the last reply was ACK; the version local is compared
                ' and cached below however the loop ended.
                If ErrorCode = HIDCommand.ErrorCode.HID_ACK Then
                    USB3ControllerDetected = True
                Else
                    USB3ControllerDetected = False
                End If

                ' Compares major and minor separately and copies them into the cached version; any
                ' difference marks the configuration changed.
                If _USB3ControllerDetected <> USB3ControllerDetected OrElse _USB3ControllerVersion.Major <> USB3ControllerVersion.Major OrElse _USB3ControllerVersion.Minor <> USB3ControllerVersion.Minor Then
                    ConfigChanged = True
                    _USB3ControllerDetected = USB3ControllerDetected
                    _USB3ControllerVersion.Major = USB3ControllerVersion.Major
                    _USB3ControllerVersion.Minor = USB3ControllerVersion.Minor
                End If

                Retry = 3
                ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                    ErrorCode = GetVideoProcessorVersion(VideoProcessorVersion)
                    If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then
                        Time.Wait(50)
                    End If
                    If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                End While
                If ErrorCode = HIDCommand.ErrorCode.HID_ACK Then
                    VideoProcessorDetected = True
                Else
                    VideoProcessorDetected = False
                End If

                If _VideoProcessorDetected <> VideoProcessorDetected OrElse _VideoProcessorVersion.Major <> VideoProcessorVersion.Major OrElse _VideoProcessorVersion.Minor <> VideoProcessorVersion.Minor Then
                    ConfigChanged = True
                    _VideoProcessorDetected = VideoProcessorDetected
                    _VideoProcessorVersion.Major = VideoProcessorVersion.Major
                    _VideoProcessorVersion.Minor = VideoProcessorVersion.Minor
                End If

                Retry = 3
                ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                    ErrorCode = IsVideoProcessorOK(VideoProcessorIsOK)
                    If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then
                        Time.Wait(50)
                    End If
                    If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                End While

                ' The status value is cached whatever code its loop ended with, since it has no
                ' separate detected flag.
                If VideoProcessorIsOK <> _VideoProcessorStatusIsOK Then
                    ConfigChanged = True
                    _VideoProcessorStatusIsOK = VideoProcessorIsOK
                End If

                Retry = 3
                ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                    ErrorCode = GetEDIDVersion(EDIDVersion)
                    If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then
                        Time.Wait(50)
                    End If
                    If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                End While
                If ErrorCode = HIDCommand.ErrorCode.HID_ACK Then
                    EDIDDetected = True
                Else
                    EDIDDetected = False
                End If

                ' A plain byte comparison alongside the detected flag decides an EDID change.
                If EDIDDetected <> _EDIDDetected OrElse EDIDVersion <> _EDIDVersion Then
                    _EDIDDetected = EDIDDetected
                    _EDIDVersion = EDIDVersion
                    ConfigChanged = True
                End If

                ' Raised once after all four queries, however many values changed.
                If ConfigChanged = True Then
                    RaiseEvent OnVersionInfoChanged(Me)
                End If
            Catch ex As Exception
                ' Values committed before the exception stay cached, but OnVersionInfoChanged is
                ' not raised for them on this call.
                RaiseEvent OnError(Me, ex.ToString)
            End Try
        Finally
            MyMutex.ReleaseMutex()
            'Locking cleanup
        End Try


    End Sub

    ''' <summary>
    ''' Reads input detection, active size, lock state and frame rate. Processor major versions
    ''' below 3 take a register-only path, and later ones take an SPI read checked against the line
    ''' rate. Differences are then committed, and OnVideoInfoChanged is raised at most once.
    ''' </summary>
    Public Sub RefreshVideoInfo()
        Dim VideoInputDetected As Boolean = False
        Dim VideoFormatDetected As New VideoFormat(0, 0, 0.0F, False)
        Dim ConfigChanged As Boolean = False
        ' Set only in the newer-processor path; while True it enables the frame-rate register
        ' fallback near the end.
        Dim FrameRateUncertain As Boolean = False

        MyMutex.WaitOne()

        Try
            Dim Retry As Integer
            Dim Retry_OK As Boolean
            Dim ErrorCode As HIDCommand.ErrorCode
            Dim FX3VideoInputRegisters As HIDCommand.VideoFormat
            Dim FrameRate As UInt16

            Try
                Retry = 0
                Retry_OK = True
                ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION

                If _isConnected = False Then
                    ' Locked is reset only when another field was non-zero, and the event fires
                    ' only when something was cleared.
                    If _VideoInputDetected <> False OrElse _VideoFormatDetected.FrameRate <> 0.0F OrElse _VideoFormatDetected.Height <> 0 OrElse _VideoFormatDetected.Width <> 0 Then
                        ConfigChanged = True
                        _VideoInputDetected = False
                        _VideoFormatDetected.FrameRate = 0.0F
                        _VideoFormatDetected.Height = 0
                        _VideoFormatDetected.Width = 0
                        _VideoFormatDetected.Locked = False
                    End If
                    If ConfigChanged = True Then
                        RaiseEvent OnVideoInfoChanged(Me)
                    End If

                    Exit Try
                End If

                ' The version comes from RefreshVersionInfo and is zeroed on a disconnect, so
                ' after a reconnect this older path is used until the version is refreshed again.
                If _VideoProcessorVersion.Major < 3 Then
                    Retry = 3
                    ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                    While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                        ErrorCode = GetVideoInputFX3(FX3VideoInputRegisters)
                        If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then Time.Wait(50)
                        If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                    End While
                    ' ActiveLinesF0 becomes the height and ActivesPixel the width.
                    If ErrorCode = HIDCommand.ErrorCode.HID_ACK Then
                        VideoInputDetected = True
                        VideoFormatDetected.Height = FX3VideoInputRegisters.ActiveLinesF0
                        VideoFormatDetected.Width = FX3VideoInputRegisters.ActivesPixel
                        If FX3VideoInputRegisters.Locked <> 0 Then
                            VideoFormatDetected.Locked = True
                        Else
                            VideoFormatDetected.Locked = False
                        End If
                    Else
                        VideoInputDetected = False
                    End If

                    ' The rate is read only once a format was found; if that read fails the input
                    ' is reported as not detected, while the size just read stays in the snapshot.
                    If VideoInputDetected = True Then
                        Retry = 3
                        ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                        While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                            ErrorCode = GetFrameRateFX3ErrorCode(FrameRate)
                            If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then Time.Wait(50)
                            If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                        End While
                        If ErrorCode = HIDCommand.ErrorCode.HID_ACK Then
                            ' Divided by 100, e.g. a raw 2997 gives 29.97.
                            VideoFormatDetected.FrameRate = FrameRate / 100.0F
                        Else
                            VideoInputDetected = False
                        End If
                    End If
                Else
                    'I don't know why, but the first call of the FX3 Video Input yield nothing, don't know if we miss something in the batch 
                    'process in HID CMD that set our regsiters and somehow it works with re-read
                    ErrorCode = GetVideoInputFX3(FX3VideoInputRegisters)

                    Retry = 3
                    ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
                    While Retry > 0 AndAlso ErrorCode <> HIDCommand.ErrorCode.HID_ACK AndAlso _isConnected = True
                        ErrorCode = GetVideoInputFX3(FX3VideoInputRegisters)
                        If ErrorCode <> HIDCommand.ErrorCode.HID_ACK Then Time.Wait(50)
                        If ErrorCode <> HIDCommand.ErrorCode.HID_BUSY Then Retry -= 1
                    End While
                    If ErrorCode = HIDCommand.ErrorCode.HID_ACK Then
                        VideoInputDetected = True
                        VideoFormatDetected.Height = FX3VideoInputRegisters.ActiveLinesF0
                        VideoFormatDetected.Width = FX3VideoInputRegisters.ActivesPixel
                        If FX3VideoInputRegisters.Locked <> 0 Then
                            VideoFormatDetected.Locked = True
                        Else
                            VideoFormatDetected.Locked = False
                        End If
                    Else
                        VideoInputDetected = False
                    End If

                    Dim PreciseFrameRate As Double = 0
                    If VideoInputDetected = True Then
                        Retry = 3
                        Retry_OK = False
                        ' Three attempts, each counted, since this read returns only success or
                        ' failure.
                        While (Retry > 0) AndAlso (Retry_OK = False) AndAlso _isConnected = True
                            Retry_OK = GetFrameRateSPIPrecise(FX3VideoInputRegisters, PreciseFrameRate)
                            If Retry_OK = False Then Time.Wait(50)
                            Retry -= 1
                        End While
                        'Successful SPI read, can trust it as valid?
                        FrameRateUncertain = True
                        ' Without a successful SPI read, the frame-rate register is read below,
                        ' unless the line-rate check forces 23.98.
                        If Retry_OK = True Then
                            ' Narrowed from Double to Single for the cached format.
                            VideoFormatDetected.FrameRate = CSng(PreciseFrameRate)
                            FrameRateUncertain = False
                        Else
                            FrameRateUncertain = True
                        End If

                        Dim VideoLineRatePrecision As Double = -1
                        ' Applies only with the input locked and a positive line-rate reading;
                        ' otherwise the rate stays as already decided.
                        If FX3VideoInputRegisters.Locked <> 0 AndAlso GetLineRatePrecise(VideoLineRatePrecision) AndAlso VideoLineRatePrecision > 0 Then
                            ' For example, a reading of 1,000,000 gives 256 / 0.01 = 25600, below
                            ' 27000, so a 1920-wide input is cached as 1080 lines at 23.98
                            ' whatever the SPI read gave.
                            Dim ModeratePrecision As Double = (256 / (VideoLineRatePrecision * (0.00000001)))
                            If FX3VideoInputRegisters.ActivesPixel = 1920 AndAlso ModeratePrecision < 27000 Then
                                FX3VideoInputRegisters.TotalLine = 1125
                                VideoFormatDetected.Height = 1080
                                VideoFormatDetected.FrameRate = 23.98F
                                ' Clearing the flag also keeps the register fallback from
                                ' overwriting the forced 23.98.
                                FrameRateUncertain = False
                            ElseIf FX3VideoInputRegisters.ActivesPixel = 1280 AndAlso ModeratePrecision < 18000 Then
                                ' The 1280-wide case works the same way with an 18000 limit and
                                ' forces 720 lines.
                                FX3VideoInputRegisters.TotalLine = 750
                                VideoFormatDetected.Height = 720
                                VideoFormatDetected.FrameRate = 23.98F
                                FrameRateUncertain = False
                            End If
                        End If
                    End If

                End If

                ' The frame-rate register is the fallback when the SPI rate could not be trusted.
                If FrameRateUncertain AndAlso GetFrameRateFX3(FrameRate) Then
                    ' Uses the same scaling by 100 as the older path; if this read fails the
                    ' snapshot keeps a zero rate.
                    VideoFormatDetected.FrameRate = FrameRate / 100.0F
                End If

                ' All five fields are compared, so a change in lock state alone is enough to raise
                ' the event.
                If _VideoInputDetected <> VideoInputDetected OrElse _VideoFormatDetected.FrameRate <> VideoFormatDetected.FrameRate OrElse _VideoFormatDetected.Height <> VideoFormatDetected.Height OrElse _VideoFormatDetected.Width <> VideoFormatDetected.Width OrElse _VideoFormatDetected.Locked <> VideoFormatDetected.Locked Then
                    ConfigChanged = True
                    _VideoInputDetected = VideoInputDetected
                    _VideoFormatDetected.FrameRate = VideoFormatDetected.FrameRate
                    _VideoFormatDetected.Height = VideoFormatDetected.Height
                    _VideoFormatDetected.Width = VideoFormatDetected.Width
                    _VideoFormatDetected.Locked = VideoFormatDetected.Locked
                End If

                If ConfigChanged = True Then
                    RaiseEvent OnVideoInfoChanged(Me)
                End If
            Catch ex As Exception
                ' The cache is written only in the commit block above, so an exception before it
                ' leaves the previous video values untouched.
                RaiseEvent OnError(Me, ex.ToString)
            End Try
        Finally
            MyMutex.ReleaseMutex()
        End Try

    End Sub
#End Region

#Region ":: Private Methods"
#End Region

#Region ":: WIN Form Related Functions"
    Private Sub SYRILIAInfo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
#End Region


End Class
