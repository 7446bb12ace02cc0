' Stand-in for hid.dll: attributes, capabilities and input reports of the simulated units
' (SimulatedUnit.vb) behind the handles FileIO.CreateFile opens.
Partial Public Class Hid

    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
        HidGuid = New Guid(SimulatedUnit.HID_CLASS_GUID)
    End Sub

    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        Dim connection As HidConnection = HidConnection.Find(HidDeviceObject)
        Dim unit As SimulatedUnit = If(connection Is Nothing, Nothing, connection.Unit)
        If unit Is Nothing Then Return False
        Attributes.VendorID = &H2997US
        Attributes.ProductID = CUShort(unit.ProductID)
        Attributes.VersionNumber = CUShort(unit.FX3Major * 256 + unit.FX3Minor)
        Return True
    End Function

    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim caps As New HIDP_CAPS
        If HidConnection.Find(hidHandle) Is Nothing Then Return caps
        ' A vendor-defined collection with one 64-byte input and output report.
        caps.UsagePage = &HFF00S
        caps.Usage = 1
        caps.InputReportByteLength = HidConnection.REPORT_LENGTH
        caps.OutputReportByteLength = HidConnection.REPORT_LENGTH
        Return caps
    End Function

    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Dim connection As HidConnection = HidConnection.Find(hidHandle)
        If connection Is Nothing Then Return False
        connection.PendingReports()
        Return True
    End Function

    ''' <summary>
    ''' The unit takes the output reports written since the last call, in order, and the input
    ''' report holds its answer to the last of them. False once the unit is gone.
    ''' </summary>
    Public Function GetInputReportViaControlTransfer(ByVal hidHandle As SafeFileHandle, ByRef inputReportBuffer() As Byte) As Boolean
        Dim connection As HidConnection = HidConnection.Find(hidHandle)
        If connection Is Nothing OrElse inputReportBuffer Is Nothing OrElse inputReportBuffer.Length < 2 Then Return False
        Dim unit As SimulatedUnit = connection.Unit
        If unit Is Nothing Then Return False
        For Each command As Byte() In connection.PendingReports()
            SyncLock unit
                connection.LastAnswer = unit.Answer(command)
            End SyncLock
        Next
        inputReportBuffer(0) = 0
        Array.Copy(connection.LastAnswer, 0, inputReportBuffer, 1, Math.Min(connection.LastAnswer.Length, inputReportBuffer.Length - 1))
        Return True
    End Function

    Public Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        If HidConnection.Find(hidDeviceObject) Is Nothing Then Return False
        numberOfInputBuffers = 32
        Return True
    End Function

    Public Function IsWindowsXpOrLater() As Boolean
        Return True
    End Function

End Class
