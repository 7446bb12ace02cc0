' Stand-in for setupapi.dll's device enumeration and user32.dll's device notifications: the HID
' interfaces of the running simulated units. While a window is registered, the units file is
' watched, and a unit that comes or goes sends that window WM_DEVICECHANGE (DBT_DEVICEARRIVAL or
' DBT_DEVICEREMOVECOMPLETE) with a DEV_BROADCAST_DEVICEINTERFACE naming its path.
Partial Public Class DeviceManagement

    Private Shared ReadOnly Windows As New Dictionary(Of IntPtr, IntPtr)
    Private Shared Watcher As Threading.Timer
    Private Shared Present As New List(Of String)
    Private Shared LastNotification As Integer

    Public Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        ' Only the HID class GUID finds anything, where SetupAPI would list the present interfaces
        ' of any class it is given.
        If myGuid <> New Guid(SimulatedUnit.HID_CLASS_GUID) Then Return False
        Dim units As List(Of SimulatedUnit) = SimulatedUnit.Running()
        For i As Integer = 0 To Math.Min(units.Count, devicePathName.Length) - 1
            devicePathName(i) = units(i).HidPath
        Next
        Return units.Count > 0
    End Function

    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As System.Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        SyncLock Windows
            If Watcher Is Nothing Then
                Present = SimulatedUnit.Running().ConvertAll(Function(u) u.HidPath)
                ' Changes are polled every 250 ms, so windows learn of them up to that late, not
                ' at once as from Windows.
                Watcher = New Threading.Timer(AddressOf Watch, Nothing, 250, 250)
            End If
            ' Path and class GUID are ignored, unlike Windows' filter: every registered window
            ' hears of every unit, and the handle is just a counter.
            LastNotification += 1
            deviceNotificationHandle = New IntPtr(LastNotification)
            Windows(deviceNotificationHandle) = formHandle
        End SyncLock
        Return True
    End Function

    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        SyncLock Windows
            Windows.Remove(deviceNotificationHandle)
        End SyncLock
    End Sub

    Private Shared Sub Watch(ByVal state As Object)
        SyncLock Windows
            Dim now As List(Of String) = SimulatedUnit.Running().ConvertAll(Function(u) u.HidPath)
            For Each path As String In now.Except(Present)
                Notify(&H8000, path)
            Next
            For Each path As String In Present.Except(now)
                Notify(&H8004, path)
            Next
            Present = now
        End SyncLock
    End Sub

    Private Shared Sub Notify(ByVal eventType As Integer, ByVal path As String)
        For Each window As IntPtr In Windows.Values.Distinct().ToList()
            Dim target As Control = Control.FromHandle(window)
            If target Is Nothing OrElse target.IsDisposed Then Continue For
            Dim broadcast As IntPtr = Marshal.AllocHGlobal(DEV_BROADCAST_NAME_OFFSET + (path.Length + 1) * 2)
            Marshal.WriteInt32(broadcast, 0, DEV_BROADCAST_NAME_OFFSET + (path.Length + 1) * 2)
            Marshal.WriteInt32(broadcast, 4, DBT_DEVTYP_DEVICEINTERFACE)
            Marshal.WriteInt32(broadcast, 8, 0)
            Marshal.Copy(New Guid(SimulatedUnit.HID_CLASS_GUID).ToByteArray(), 0, IntPtr.Add(broadcast, 12), 16)
            Dim name() As Char = (path & ControlChars.NullChar).ToCharArray()
            Marshal.Copy(name, 0, IntPtr.Add(broadcast, DEV_BROADCAST_NAME_OFFSET), name.Length)
            Try
                target.BeginInvoke(New Action(Sub()
                                                  Try
                                                      ' Windows sends the message at once: a window that has stopped its notifications since gets none.
                                                      SyncLock Windows
                                                          If Not Windows.ContainsValue(window) Then Return
                                                      End SyncLock
                                                      Dim m As Message = Message.Create(window, &H219, New IntPtr(eventType), broadcast)
                                                      GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, New Object() {m})
                                                  Finally
                                                      Marshal.FreeHGlobal(broadcast)
                                                  End Try
                                              End Sub))
            Catch ex As InvalidOperationException
                Marshal.FreeHGlobal(broadcast)
            End Try
        Next
    End Sub

End Class
