''' <summary>
''' Opens device handles. CreateFile sits in Win32/FileIO.vb (kernel32.dll) or, off Windows, in
''' the stand-in of stubs/VBLibraries.Utils.
''' </summary>
Partial Public Class FileIO
    Public Const GENERIC_READ As UInt32 = &H80000000UI
    Public Const GENERIC_WRITE As UInt32 = &H40000000UI
    Public Const FILE_SHARE_READ As Int32 = 1
    Public Const FILE_SHARE_WRITE As Int32 = 2
    Public Const OPEN_EXISTING As Int32 = 3
End Class
