' Windows implementation of device enumeration and notification: setupapi.dll, user32.dll.
Partial Public Class DeviceManagement

    ''' <summary>
    ''' Combined as &amp;H12: only interfaces present now, and the GUID names an interface class.
    ''' </summary>
    Private Const DIGCF_PRESENT As Int32 = &H2
    Private Const DIGCF_DEVICEINTERFACE As Int32 = &H10
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0
    ''' <summary>
    ''' SetupDiGetClassDevs signals failure with this value (-1), not with zero.
    ''' </summary>
    Private Shared ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    ''' <summary>
    ''' The layout must match the native one: cbSize is 28 on 32-bit and 32 on 64-bit, where the
    ''' pointer is aligned after 4+16+4 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As System.Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' dbcc_name holds only the first UTF-16 character. The marshalled size is 4+4+4+16+2, padded
    ''' to 32, and the name sits at offset 28, the DEV_BROADCAST_NAME_OFFSET that DeviceNameMatch
    ''' reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
        Public dbcc_classguid As System.Guid
        Public dbcc_name As Int16
    End Structure

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As System.Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> _
    Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As System.Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> _
    Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Fills devicePathName with the paths of the present device interfaces of class myGuid;
    ''' True when at least one was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        ' The caller sizes the array, and its length caps how many interfaces are read.
        If devicePathName Is Nothing Then Return False
        Dim deviceFound As Boolean = False
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        ' Either value means no list. Only after this check does the Finally below own the list.
        If deviceInfoSet = IntPtr.Zero OrElse deviceInfoSet = INVALID_HANDLE_VALUE Then Return False
        Try
            Dim memberIndex As Int32 = 0
            ' The loop stops at the array's end or when SetupDiEnumDeviceInterfaces runs out of
            ' members.
            Do While memberIndex < devicePathName.Length
                Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
                interfaceData.cbSize = Marshal.SizeOf(interfaceData)
                If Not SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, interfaceData) Then Exit Do

                ' First call: ask for the size of SP_DEVICE_INTERFACE_DETAIL_DATA.
                Dim bufferSize As Int32 = 0
                ' This call is expected to fail. Its only use is the required size it writes to
                ' bufferSize.
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
                ' A zero size skips the member, but memberIndex still advances, so that slot keeps
                ' its earlier value.
                If bufferSize > 0 Then
                    Dim detailBuffer As IntPtr = Marshal.AllocHGlobal(bufferSize)
                    Try
                        ' cbSize is the size of the fixed part: DWORD plus one TCHAR, padded on 64-bit.
                        Marshal.WriteInt32(detailBuffer, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
                        If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detailBuffer, bufferSize, bufferSize, IntPtr.Zero) Then
                            ' The path follows the 4-byte cbSize. Each path keeps its member's
                            ' index, so a failed detail call leaves a gap in the array.
                            devicePathName(memberIndex) = Marshal.PtrToStringAuto(IntPtr.Add(detailBuffer, 4))
                            deviceFound = True
                        End If
                    Finally
                        Marshal.FreeHGlobal(detailBuffer)
                    End Try
                End If
                memberIndex += 1
            Loop
        Finally
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try
        ' True when at least one path was written, even if other members failed.
        Return deviceFound
    End Function

    ''' <summary>
    ''' Asks for WM_DEVICECHANGE messages to formHandle on arrival and removal of device
    ''' interfaces of class classGuid; True when the registration succeeded.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As System.Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim filter As New DEV_BROADCAST_DEVICEINTERFACE
        ' This comes to 32 bytes, as traced for the structure above.
        filter.dbcc_size = Marshal.SizeOf(filter)
        filter.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        filter.dbcc_reserved = 0
        filter.dbcc_classguid = classGuid
        Dim buffer As IntPtr = Marshal.AllocHGlobal(filter.dbcc_size)
        Try
            Marshal.StructureToPtr(filter, buffer, False)
            ' A flag of 0 makes formHandle a window handle, so notifications arrive as
            ' WM_DEVICECHANGE messages to that window.
            deviceNotificationHandle = RegisterDeviceNotification(formHandle, buffer, DEVICE_NOTIFY_WINDOW_HANDLE)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        ' A zero handle means the registration failed. Otherwise the caller keeps the handle for
        ' StopReceivingDeviceNotifications.
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

    ''' <summary>
    ''' Ends the notifications started by RegisterForDeviceNotifications.
    ''' </summary>
    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        ' A zero handle, as left by a failed registration, is skipped. The result of unregistering
        ' is not returned.
        If deviceNotificationHandle <> IntPtr.Zero Then UnregisterDeviceNotification(deviceNotificationHandle)
    End Sub

End Class
