' Windows implementation of the HID access: hid.dll.
Partial Public Class Hid

    Private Const HIDP_STATUS_SUCCESS As Int32 = &H110000

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
    End Sub

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Private Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Private Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Private Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Private Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Private Shared Function HidD_GetInputReport(ByVal HidDeviceObject As SafeFileHandle, ByVal ReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Private Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' Reads the device's top-level capabilities (report lengths, usage) from its preparsed data.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr = IntPtr.Zero
        Dim caps As New HIDP_CAPS
        Try
            If HidD_GetPreparsedData(hidHandle, preparsedData) Then
                If HidP_GetCaps(preparsedData, caps) <> HIDP_STATUS_SUCCESS Then caps = New HIDP_CAPS
            End If
        Finally
            If preparsedData <> IntPtr.Zero Then HidD_FreePreparsedData(preparsedData)
        End Try
        Return caps
    End Function

    ''' <summary>
    ''' Discards the input reports waiting in the driver's buffer.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function

    ''' <summary>
    ''' Reads an input report with a control transfer; byte 0 holds the report ID.
    ''' </summary>
    Public Function GetInputReportViaControlTransfer(ByVal hidHandle As SafeFileHandle, ByRef inputReportBuffer() As Byte) As Boolean
        If inputReportBuffer Is Nothing OrElse inputReportBuffer.Length = 0 Then Return False
        Return HidD_GetInputReport(hidHandle, inputReportBuffer, inputReportBuffer.Length)
    End Function

    ''' <summary>
    ''' Reads the size of the driver's ring buffer of input reports.
    ''' </summary>
    Public Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        Return HidD_GetNumInputBuffers(hidDeviceObject, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' True on Windows XP (5.1) or later, where HidD_GetInputReport and HidD_SetOutputReport exist.
    ''' </summary>
    Public Function IsWindowsXpOrLater() As Boolean
        Return Environment.OSVersion.Version >= New Version(5, 1)
    End Function

End Class
