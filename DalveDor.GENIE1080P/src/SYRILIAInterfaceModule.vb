' The analyzer filter's COM interface and the CLSIDs DSVideoGraph creates or matches.
' The analyzer is the maker's own filter, installed with the unit's software; the CLSID and IID
' below stand for its registered ones. The others are Windows' own filters and media type.
Public Module SYRILIAInterfaceModule

    Public Enum HRESULT As Integer
        S_OK = 0
        S_FALSE = 1
    End Enum

    ' MEDIATYPE_Video
    Public ReadOnly CLSID_MEdiaType_Video As New Guid("73646976-0000-0010-8000-00aa00389b71")
    Public ReadOnly CLSID_SYRILIAFilterAnalyzer As New Guid("fc311430-118b-45b6-ab0a-c93b69e35090")
    ' AVI Decompressor
    Public ReadOnly CLSID_AVIDec As New Guid("cf49d4e0-1115-11ce-b03a-0020af0ba770")
    ' Video Renderer (the old one)
    Public ReadOnly CLSID_Renderer As New Guid("70e102b0-5556-11ce-97c0-00aa0055595a")
    ' Video Mixing Renderer 9
    Public ReadOnly CLSID_RendererVMR9 As New Guid("51b4abf3-748f-4e3b-a276-c828330e926a")

    ''' <summary>
    ''' What the analyzer measures on the stream it passes on: frame rate in 1/100 fps, frame size,
    ''' the last sample's time stamps, and whether it regenerates them (0 off, else on).
    ''' </summary>
    <ComImport(), Guid("def84811-6b09-4c22-b051-b3eb3514103d"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface ISourcePropertiesSyrilia
        <PreserveSig()> Function GetFrameRate(ByRef FrameRate As Int64) As HRESULT
        <PreserveSig()> Function GetFormat(ByRef Width As Long, ByRef Height As Long) As HRESULT
        <PreserveSig()> Function GetPresentationTimeStampStart(ByRef PTSStart As Int64) As HRESULT
        <PreserveSig()> Function GetPresentationTimeStampStop(ByRef PTSStop As Int64) As HRESULT
        <PreserveSig()> Function GetPTSRegenerationMode(ByRef Mode As Byte) As HRESULT
        <PreserveSig()> Function SetPTSRegenerationMode(ByVal Mode As Byte) As HRESULT
    End Interface

End Module
