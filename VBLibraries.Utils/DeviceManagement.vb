''' <summary>
''' Finds HID devices and follows their arrival and removal. Enumeration and notification
''' registration sit in Win32/DeviceManagementNative.vb (setupapi.dll, user32.dll) or, off
''' Windows, in the stand-in of stubs/VBLibraries.Utils.
''' </summary>
Partial Public Class DeviceManagement

    Friend Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    ' DEV_BROADCAST_DEVICEINTERFACE: size, device type, reserved, class GUID, then the device
    ' path as a null-terminated UTF-16 string.
    Friend Const DEV_BROADCAST_NAME_OFFSET As Integer = 28

    ''' <summary>
    ''' True when the WM_DEVICECHANGE message m names the device interface at DevicePathName.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal DevicePathName As String) As Boolean
        If m.LParam = IntPtr.Zero OrElse DevicePathName Is Nothing Then Return False
        If Marshal.ReadInt32(m.LParam, 4) <> DBT_DEVTYP_DEVICEINTERFACE Then Return False
        Dim name As String = Marshal.PtrToStringUni(IntPtr.Add(m.LParam, DEV_BROADCAST_NAME_OFFSET))
        Return String.Compare(name, DevicePathName, True) = 0
    End Function

End Class
