''' <summary>
''' HID device information and access. The report exchange itself sits in Win32/HidNative.vb
''' (hid.dll, kernel32.dll) or, off Windows, in the stand-in of stubs/VBLibraries.Utils.
''' </summary>
Partial Public Class Hid

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
        Public FeatureReportByteLength As Int16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved() As Int16
        Public NumberLinkCollectionNodes As Int16
        Public NumberInputButtonCaps As Int16
        Public NumberInputValueCaps As Int16
        Public NumberInputDataIndices As Int16
        Public NumberOutputButtonCaps As Int16
        Public NumberOutputValueCaps As Int16
        Public NumberOutputDataIndices As Int16
        Public NumberFeatureButtonCaps As Int16
        Public NumberFeatureValueCaps As Int16
        Public NumberFeatureDataIndices As Int16
    End Structure

    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    ''' <summary>
    ''' Names the top-level usage: the system takes exclusive access to mice and keyboards.
    ''' </summary>
    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        If MyCapabilities.UsagePage = 1 Then
            If MyCapabilities.Usage = 2 Then Return "mouse"
            If MyCapabilities.Usage = 6 Then Return "keyboard"
        End If
        Return String.Format("usage page {0:X4}, usage {1:X4}", MyCapabilities.UsagePage, MyCapabilities.Usage)
    End Function

    Public Shared Sub DisplayException(ByVal Name As String, ByVal e As Exception)
        Console.Error.WriteLine("Exception in " & Name & ": " & e.Message)
    End Sub

End Class
