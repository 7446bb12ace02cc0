' Stand-in for DirectShowLib (the .NET declarations of Windows' DirectShow), which no registry
' serves. It declares only the types and members that DSVideoGraph and PropertyPage use, so the
' part builds here. Constants and GUIDs are DirectShow's own values; what needs DirectShow itself
' (creating its COM objects, enumerating devices, the running object table, its error texts)
' throws PlatformNotSupportedException. Mono has no COM either (Marshal.ReleaseComObject throws on
' anything that is not a COM object), so no stand-in can make a graph run on this machine: only
' the rules DSVideoGraph holds without a graph can run here.

Friend Module NoDirectShow
    Function Missing(ByVal what As String) As PlatformNotSupportedException
        Return New PlatformNotSupportedException(what & " needs DirectShow, which only Windows has: no graph can run on this machine.")
    End Function
End Module

' The COM objects DSVideoGraph creates.
Public Class FilterGraph
    Public Sub New()
        Throw Missing("The filter graph manager")
    End Sub
End Class

Public Class CaptureGraphBuilder2
    Public Sub New()
        Throw Missing("The capture graph builder")
    End Sub
End Class

Public Class CreateDevEnum
    Public Sub New()
        Throw Missing("The system device enumerator")
    End Sub
End Class

Public Class AVIDec
    Public Sub New()
        Throw Missing("The AVI decompressor")
    End Sub
End Class

Public Class Colour
    Public Sub New()
        Throw Missing("The color space converter")
    End Sub
End Class

Public Class DsDevice
    Public ReadOnly Property Name As String

    Public Shared Function GetDevicesOfCat(ByVal category As Guid) As DsDevice()
        Throw Missing("Listing the devices of a category")
    End Function

    Public Function GetPropBagValue(ByVal propName As String) As String
        Throw Missing("A device's property bag")
    End Function
End Class

Public Class DsROTEntry
    Implements IDisposable

    Public Sub New(ByVal graph As IGraphBuilder)
        Throw Missing("The running object table")
    End Sub

    ''' <summary>
    ''' Disposing does nothing here, while DirectShowLib's DsROTEntry revokes the graph's
    ''' running-object-table registration; this constructor throws before any registration could
    ''' exist.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class DsError
    Public Shared Sub ThrowExceptionForHR(ByVal hr As Integer)
        ' Only a negative HRESULT throws, as in DirectShowLib, but here the exception comes from
        ' Marshal.ThrowExceptionForHR alone. DirectShowLib throws a COMException carrying
        ' DirectShow's error text when that text exists.
        If hr < 0 Then Marshal.ThrowExceptionForHR(hr)
    End Sub

    Public Shared Function GetErrorText(ByVal hr As Integer) As String
        Throw Missing("The error text of an HRESULT")
    End Function
End Class

Public Class DsUtils
    Public Shared Sub FreeAMMediaType(ByVal mt As AMMediaType)
        ' Only the format block is freed and its pointer zeroed. DirectShowLib also clears
        ' formatSize and releases the pUnk interface pointer, and this AMMediaType declares
        ' neither field.
        If mt.formatPtr <> IntPtr.Zero Then Marshal.FreeCoTaskMem(mt.formatPtr)
        mt.formatPtr = IntPtr.Zero
    End Sub
End Class

Public Class DsToString
    ''' <summary>The name of a known subtype, else the GUID itself.</summary>
    Public Shared Function MediaSubTypeToString(ByVal guid As Guid) As String
        ' Only the eight subtypes declared in this stub's MediaSubType can match, so any other
        ' subtype, including ones DirectShowLib's MediaSubType names, comes back as its GUID text.
        For Each f As Reflection.FieldInfo In GetType(MediaSubType).GetFields()
            If guid.Equals(f.GetValue(Nothing)) Then Return f.Name
        Next
        Return guid.ToString()
    End Function
End Class

' GUIDs and constants of DirectShow.
Public Class MediaType
    Public Shared ReadOnly Video As New Guid("73646976-0000-0010-8000-00aa00389b71")
End Class

Public Class MediaSubType
    Public Shared ReadOnly RGB24 As New Guid("e436eb7d-524f-11ce-9f53-0020af0ba770")
    Public Shared ReadOnly UYVY As New Guid("59565955-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly YUY2 As New Guid("32595559-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly YUYV As New Guid("56595559-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly NV12 As New Guid("3231564e-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly YV12 As New Guid("32315659-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly I420 As New Guid("30323449-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly Asf As New Guid("3db80f90-9412-11d1-aded-0000f8754b99")
End Class

Public Class FormatType
    Public Shared ReadOnly VideoInfo As New Guid("05589f80-c356-11ce-bf01-00aa0055595a")
End Class

Public Class PinCategory
    Public Shared ReadOnly Capture As New Guid("fb6c4281-0353-11d1-905f-0000c0cc16ba")
End Class

Public Class FilterCategory
    Public Shared ReadOnly VideoInputDevice As New Guid("860bb310-5d01-11d0-bd3b-00a0c911ce86")
End Class

Public Enum PinDirection
    Input = 0
    Output = 1
End Enum

Public Enum CDef
    None = 0
End Enum

Public Enum OABool
    [False] = 0
    [True] = -1
End Enum

<Flags()>
Public Enum WindowStyle
    ClipChildren = &H2000000
    Child = &H40000000
End Enum

Public Enum EventCode
    Complete = 1
End Enum

' Structures, laid out as DirectShow's, with only the fields DSVideoGraph reads named.
Public Class AMMediaType
    Public majorType As Guid
    Public subType As Guid
    Public formatType As Guid
    Public formatPtr As IntPtr
End Class

<StructLayout(LayoutKind.Explicit, Size:=40)>
Public Structure BitmapInfoHeader
    <FieldOffset(4)> Public Width As Integer
    <FieldOffset(8)> Public Height As Integer
    <FieldOffset(20)> Public ImageSize As Integer
End Structure

<StructLayout(LayoutKind.Explicit, Size:=88)>
Public Class VideoInfoHeader
    <FieldOffset(40)> Public AvgTimePerFrame As Long
    <FieldOffset(48)> Public BmiHeader As BitmapInfoHeader
End Class

<StructLayout(LayoutKind.Explicit, Size:=128)>
Public Class VideoStreamConfigCaps
    <FieldOffset(104)> Public MinFrameInterval As Long
    <FieldOffset(112)> Public MaxFrameInterval As Long
End Class

<StructLayout(LayoutKind.Sequential)>
Public Structure DsCAUUID
    Public cElems As Integer
    Public pElems As IntPtr
End Structure

' Interfaces, with only the methods DSVideoGraph and PropertyPage call.
<Guid("56a86895-0ad4-11ce-b03a-0020af0ba770")>
Public Interface IBaseFilter
End Interface

Public Interface IPin
End Interface

Public Interface IFileSinkFilter
End Interface

Public Interface IMediaSample
End Interface

Public Interface IGraphBuilder
    Function AddFilter(ByVal filter As IBaseFilter, ByVal name As String) As Integer
    Function Connect(ByVal pinOut As IPin, ByVal pinIn As IPin) As Integer
    Function Render(ByVal pinOut As IPin) As Integer
    Function Disconnect(ByVal pin As IPin) As Integer
End Interface

Public Interface IFilterGraph2
    Inherits IGraphBuilder
End Interface

Public Interface ICaptureGraphBuilder2
    Function SetFiltergraph(ByVal graph As IGraphBuilder) As Integer
    Function FindPin(ByVal source As Object, ByVal direction As PinDirection, ByVal category As Guid, ByVal type As Guid, ByVal unconnected As Boolean, ByVal num As Integer, ByRef pin As IPin) As Integer
    Function RenderStream(ByVal category As Guid, ByVal type As Guid, ByVal source As Object, ByVal compressor As IBaseFilter, ByVal renderer As IBaseFilter) As Integer
    Function SetOutputFileName(ByVal subType As Guid, ByVal fileName As String, ByRef mux As IBaseFilter, ByRef sink As IFileSinkFilter) As Integer
End Interface

Public Interface IMediaControl
    Function Run() As Integer
    Function [Stop]() As Integer
    Function StopWhenReady() As Integer
End Interface

Public Interface IMediaEventEx
    Function SetNotifyWindow(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal instanceData As IntPtr) As Integer
    Function GetEvent(ByRef code As EventCode, ByRef param1 As Integer, ByRef param2 As Integer, ByVal timeout As Integer) As Integer
    Function FreeEventParams(ByVal code As EventCode, ByVal param1 As Integer, ByVal param2 As Integer) As Integer
End Interface

Public Interface IVideoWindow
    Function put_Owner(ByVal owner As IntPtr) As Integer
    Function put_WindowStyle(ByVal style As WindowStyle) As Integer
    Function put_Visible(ByVal visible As OABool) As Integer
    Function SetWindowPosition(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As Integer
    Function NotifyOwnerMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
End Interface

Public Interface IAMStreamConfig
    Function SetFormat(ByVal mt As AMMediaType) As Integer
    Function GetFormat(ByRef mt As AMMediaType) As Integer
    Function GetNumberOfCapabilities(ByRef count As Integer, ByRef size As Integer) As Integer
    Function GetStreamCaps(ByVal index As Integer, ByRef mt As AMMediaType, ByVal caps As IntPtr) As Integer
End Interface

Public Interface IQualProp
    Function get_FramesDroppedInRenderer(ByRef frames As Integer) As Integer
    Function get_FramesDrawn(ByRef frames As Integer) As Integer
    Function get_AvgFrameRate(ByRef rate As Integer) As Integer
    Function get_Jitter(ByRef jitter As Integer) As Integer
    Function get_AvgSyncOffset(ByRef offset As Integer) As Integer
    Function get_DevSyncOffset(ByRef offset As Integer) As Integer
End Interface

Public Interface ISampleGrabberCB
    Function SampleCB(ByVal sampleTime As Double, ByVal sample As IMediaSample) As Integer
    Function BufferCB(ByVal sampleTime As Double, ByVal buffer As IntPtr, ByVal bufferLen As Integer) As Integer
End Interface

Public Interface ISampleGrabber
    Function SetOneShot(ByVal oneShot As Boolean) As Integer
    Function SetMediaType(ByVal mt As AMMediaType) As Integer
    Function GetConnectedMediaType(ByVal mt As AMMediaType) As Integer
    Function SetBufferSamples(ByVal bufferThem As Boolean) As Integer
    Function GetCurrentBuffer(ByRef bufferSize As Integer, ByVal buffer As IntPtr) As Integer
    Function SetCallback(ByVal callback As ISampleGrabberCB, ByVal whichMethod As Integer) As Integer
End Interface

Public Interface ISpecifyPropertyPages
    Function GetPages(ByRef pages As DsCAUUID) As Integer
End Interface

Public Interface IConfigAsfWriter
    Function ConfigureFilterUsingProfileGuid(ByVal profile As Guid) As Integer
End Interface

Public Interface ICreateDevEnum
    Function CreateClassEnumerator(ByVal category As Guid, ByRef enumMoniker As ComTypes.IEnumMoniker, ByVal flags As CDef) As Integer
End Interface

<Guid("55272a00-42cb-11ce-8135-00aa004bb851")>
Public Interface IPropertyBag
    Function Read(ByVal propName As String, ByRef value As Object, ByVal errorLog As Object) As Integer
End Interface
