Imports System.Globalization
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports System.IO
Imports VBLibraries.Utils
Imports VBLibraries.Utils.BaseUtility
Imports VBLibraries.Utils.DeviceInfo

''' <summary>
''' Inherits Form so that it owns a window handle: FindTheHid and Connect register that Handle for
''' device notifications, and the overridden WndProc receives the resulting WM_DEVICECHANGE
''' messages. The form is never shown by this code; it serves as the message target and as the
''' holder of one device connection.
''' </summary>
Public Class SYRILIADVI_2_USB3
    Inherits System.Windows.Forms.Form

#Region "Public_Events_and _Delegates"
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)
    ''' <summary>
    ''' Status text for firmware, erase and programming steps; the Upload methods put DeviceName
    ''' into the text when it is not empty.
    ''' </summary>
    Public Event OnSYRILIAActionReport(ByVal Sender As Object, ByVal ActionDescription As String)
    ''' <summary>
    ''' Raised by FindTheHid and Connect once the read/write handle has opened, carrying the device
    ''' interface path.
    ''' </summary>
    Public Event OnDeviceConnected(ByVal Sender As Object, ByVal Device As String)
    ''' <summary>
    ''' Raised with the stored path when a connection ends, from OnDeviceChange on removal or from
    ''' CloseCommunications, in both cases only while myDeviceDetected is True.
    ''' </summary>
    Public Event OnDeviceDisconnected(ByVal Sender As Object, ByVal Device As String)
    ''' <summary>
    ''' Diagnostic text; DebugWriteLine feeds it while EnableDebugConsoleWrite is True, and many
    ''' methods raise it directly.
    ''' </summary>
    Public Event OnDebugReport(ByVal Sender As Object, ByVal ReportMessage As String)
    ''' <summary>
    ''' Percent from 0 to 100 for the erase, save and program loops; fractional values are rounded
    ''' when converted to Byte.
    ''' </summary>
    Public Event OnTaskProgression(ByVal Sender As Object, ByVal Percent As Byte)
    ''' <summary>
    ''' Raised when Windows reports the arrival of the stored device path; the class does not
    ''' reconnect on its own, so a handler has to call Connect or Startup.
    ''' </summary>
    Public Event OnDeviceAttached(ByVal Sender As Object, ByVal Device As String)
    ''' <summary>
    ''' The full input report as read, including the report ID byte at index 0 that ReceivedReports
    ''' strips from Answer.
    ''' </summary>
    Public Event OnRxReport(ByVal Sender As Object, ByVal DataRx() As Byte)
    ''' <summary>
    ''' The full output report as written, with report ID 0 at index 0 followed by the command
    ''' bytes.
    ''' </summary>
    Public Event OnTxReport(ByVal Sender As Object, ByVal DataTx() As Byte)

    ''' <summary>
    ''' Selects the wording MessageBoxHIDErrorCode uses for TARGET_REG_ACCESS_NOT_SUPPORTED;
    ''' Unspecified is its default argument.
    ''' </summary>
    Public Enum RequestType As Integer
        Read = 0
        Write = 1
        Unspecified = 2
    End Enum
#End Region

#Region "Cypress_Declaration"
    Private CyBootDevice As CyUSB.CyUSBDevice
    Private CyDeviceProgrammingInProgress As Boolean = False
    ''' <summary>
    ''' Returns the CyUSB list built in the constructor, the same list DownloadFirmwareInSPIEEPROM
    ''' polls for the boot programmer; it is Nothing after Terminate.
    ''' </summary>
    Public ReadOnly Property GetDeviceInBootmodeList As CyUSB.USBDeviceList
        Get
            Return usbDevices
        End Get
    End Property

#End Region

#Region "Variables and objects"
    'State of the device
    Private deviceNotificationHandle As IntPtr
    ''' <summary>
    ''' True when the read/write reopen of the matched device failed; in that case no FileStream is
    ''' created for the connection.
    ''' </summary>
    Private exclusiveAccess As Boolean
    ''' <summary>
    ''' Created over hidHandle and used by SendReports to write output reports; input reports are
    ''' not read through it but by control transfer in ReceivedReports.
    ''' </summary>
    Private fileStreamdevicedata As FileStream
    ''' <summary>
    ''' Handle to the matched device: first a zero-access handle for the attribute and capability
    ''' queries, then replaced by a read/write handle once notifications are registered.
    ''' </summary>
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    ''' <summary>
    ''' Connection flag shared by discovery, notification and I/O code; ReadFromDevice calls
    ''' FindTheHid again whenever it is False, and OnDeviceChange and CloseCommunications clear it.
    ''' </summary>
    Private myDeviceDetected As Boolean
    ''' <summary>
    ''' Interface path of the matched HID; DeviceNameMatch compares WM_DEVICECHANGE messages against
    ''' it, and it is passed in the connection events.
    ''' </summary>
    Private myDevicePathName As String
    Private MyDebugging As New Debugging
    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid
    ''' <summary>
    ''' Builds command reports and parses device answers; Terminate sets it to Nothing, after which
    ''' the register methods return HID_PC_EXCEPTION.
    ''' </summary>
    Private CommandBuilder As HIDCommand

    Private EnableLog As Boolean = True

    ''' <summary>
    ''' Hex digit strings parsed into the integer IDs below; for example "2997" parses to 10647 and
    ''' "04B4" to 1204.
    ''' </summary>
    Private US3VendorIdCypress As String = "04B4"
    Private US3ProductIdCypress As String = "00FA"
    Private US3VendorIdSyrilia As String = "2997"
    Private US3ProductIDextera As String = "0001"
    Private US3ProductIDalmevel As String = "0002"
    Private US3ProductIDextera4K As String = "0004"

    ''' <summary>
    ''' These initializers read the string fields above, which works because instance field
    ''' initializers run in declaration order; AllowHexSpecifier parses the digits as hex without a
    ''' 0x prefix. The results are compared with the VendorID and ProductID from HIDD_ATTRIBUTES.
    ''' </summary>
    Private VendorIDCypress As Integer = Integer.Parse(US3VendorIdCypress, NumberStyles.AllowHexSpecifier)
    Private ProductIDCypress As Integer = Integer.Parse(US3ProductIdCypress, NumberStyles.AllowHexSpecifier)
    Private VendorIDNIGENI As Integer = Integer.Parse(US3VendorIdSyrilia, NumberStyles.AllowHexSpecifier)
    Private ProductIDDextera As Integer = Integer.Parse(US3ProductIDextera, NumberStyles.AllowHexSpecifier)
    Private ProductIDDalmevel As Integer = Integer.Parse(US3ProductIDextera, NumberStyles.AllowHexSpecifier)
    Private ProductIDDextera4K As Integer = Integer.Parse(US3ProductIDextera4K, NumberStyles.AllowHexSpecifier)

    ''' <summary>
    ''' Gates DebugWriteLine; the constructor sets it True again after the field initializer.
    ''' </summary>
    Private EnableDebugConsoleWrite As Boolean = True
    ''' <summary>
    ''' Substrings searched for in PNPDeviceID by IsSyriliaPresent and
    ''' IsSyriliaPresentInNonWorkingDevice; product 0004, which the HID scans accept, has no entry
    ''' here.
    ''' </summary>
    Public Const SYRILIA_OLD_PNPID As String = "USB\VID_04B4&PID_00FA"
    Public Const SYRILIA_DEXTERA_PNPID As String = "USB\VID_2997&PID_0001"
    Public Const SYRILIA_DALMEVEL_PNPID As String = "USB\VID_2997&PID_0002"
    Public Const SYRILIA_DO_NOT_USE_MSGBOX As Boolean = True

#End Region

#Region "USBDevice_Interface"

    ''' <summary>
    ''' CyUSB list of devices under the Cypress class GUID, used by the bootloader and firmware
    ''' download path and separate from the HID connection.
    ''' </summary>
    Private usbDevices As CyUSB.USBDeviceList


    ''' <summary>
    ''' Handles WM_DEVICECHANGE payloads passed on by WndProc. WParam &amp;H8000 is an arrival and
    ''' &amp;H8004 a removal; both are acted on only when DeviceNameMatch ties the message to
    ''' myDevicePathName, so changes of other devices are logged and otherwise ignored.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As System.Windows.Forms.Message)
        Try
            If (m.WParam.ToInt32 = &H8000) Then
                DebugWriteLine("A device has been attached.")
                If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                    RaiseEvent OnDebugReport(Me, "SYRILIA device attached.")
                    RaiseEvent OnDeviceAttached(Me, myDevicePathName)
                End If
            ElseIf (m.WParam.ToInt32() = &H8004) Then
                DebugWriteLine("A device has been removed.")

                If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                    RaiseEvent OnDebugReport(Me, "SYRILIA device removed.")
                    ' OnDeviceDisconnected fires only when a connection existed, so a removal that
                    ' follows CloseCommunications, which already cleared the flag and raised the
                    ' event, is not reported twice.
                    If myDeviceDetected Then
                        RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                    End If
                    ' Clearing the flag makes the next ReadFromDevice rescan with FindTheHid.
                    myDeviceDetected = False
                End If
            ElseIf (m.WParam.ToInt32() = &H7) Then
                ' &H7 signals a change in the device tree without naming a device; it goes to the
                ' console rather than to OnDebugReport.
                Console.WriteLine("A device has node changed.")
            End If
        Catch ex As Exception
            ' Errors are shown through Hid.DisplayException and rethrown to WndProc, which shows
            ' and rethrows them again.
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Sets the CyUSB class GUID before building the USBDeviceList so the list is created with that
    ''' GUID, then hooks the list's attach and remove events. The HID helpers are created again
    ''' here, replacing the instances made by the field initializers.
    ''' </summary>
    Public Sub New()
        CyUSB.CyConst.SetClassGuid("{CDBF8987-75F1-468e-8217-97197F88F773}")
        usbDevices = New CyUSB.USBDeviceList(CyUSB.CyConst.DEVICES_CYUSB)
        AddHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
        AddHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved

        MyDebugging = New Debugging()
        MyDeviceManagement = New DeviceManagement()
        MyHid = New Hid()
        CommandBuilder = New HIDCommand()

        EnableDebugConsoleWrite = True

    End Sub

    ''' <summary>
    ''' Drops the helper objects and the CyUSB list and unhooks its events. Startup later rebuilds
    ''' MyHid and CommandBuilder but not MyDebugging, MyDeviceManagement or usbDevices, so
    ''' FindTheHid on this instance fails with a NullReferenceException once Terminate has run.
    ''' </summary>
    Public Sub Terminate()
        MyDebugging = Nothing
        MyDeviceManagement = Nothing
        MyHid = Nothing

        ' The handlers are removed before the reference is dropped, so the list stops calling into
        ' this form.
        If (usbDevices IsNot Nothing) Then
            RemoveHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
            RemoveHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved

        End If

        usbDevices = Nothing
        CommandBuilder = Nothing
    End Sub

#End Region


#Region "noncypree commands"

    ''' <summary>
    ''' Scans the system HIDs and connects to the first one whose vendor and product IDs match,
    ''' whatever its path; Connect repeats this flow and additionally requires a given path. On a
    ''' match the scan handle stays open for the capability query, notifications move to this
    ''' device, and the handle is reopened for read/write with a FileStream over it.
    ''' logOndiscoveryOnly suppresses the "Device not found." event but not the debug line.
    ''' </summary>
    Private Function FindTheHid(Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean

        Try
            'Find the HID.
            Dim deviceFound As Boolean
            ' FindDeviceFromGuid fills these 128 slots with device paths; the loop below walks the
            ' slots in order until a match or the end of the array.
            Dim Devices(0 To 127) As String
            Dim inputReportBuffer() As Byte = Nothing
            Dim outputReportBuffer() As Byte = Nothing
            Dim hidGuid As Guid
            Dim memberIndex As Integer
            Dim success As Boolean
            ' Cleared first so the result reflects this scan alone and the loop's exit test starts
            ' from False.
            myDeviceDetected = False

            'Get the GUID for all system HIDs.
            Hid.HidD_GetHidGuid(hidGuid)

            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & hidGuid.ToString())

            'Fill an array with the device path names of all attached HIDs.
            deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, Devices)

            'If there is at least one HID, attempt to read the Vendor ID and Product ID 
            'of each device until there is a match or all devices have been examined.

            If deviceFound Then
                memberIndex = 0
                Do
                    'Get a handle to the device.
                    hidHandle = FileIO.CreateFile(Devices(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                                                  IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    DebugWriteLine(MyDebugging.ResultOfAPICall("CreateFile"))
                    DebugWriteLine("  Returned handle: " & hidHandle.ToString)

                    If Not (hidHandle.IsInvalid) Then
                        'The returned handle is valid, 
                        'so find out if this is the device we're looking for.

                        'Set the Size property of DeviceAttributes to the number of bytes in the structure. 
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        'Get the Device Attributes.
                        success = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        If (success) Then
                            'The attributes are available.
                            'Find out if the device matches the one we're looking for.

                            DebugWriteLine("  HIDD_ATTRIBUTES structure filled without error.")
                            DebugWriteLine("  Structure size: " & MyHid.DeviceAttributes.Size)
                            DebugWriteLine("  Vendor ID: " & Hex(MyHid.DeviceAttributes.VendorID))
                            DebugWriteLine("  Product ID: " & Hex(MyHid.DeviceAttributes.ProductID))
                            DebugWriteLine("  Version Number: " & Hex(MyHid.DeviceAttributes.VersionNumber))

                            'Find out if the device matches the one we're looking for.
                            If ((MyHid.DeviceAttributes.VendorID = VendorIDCypress) And _
                                    (MyHid.DeviceAttributes.ProductID = ProductIDCypress)) OrElse _
                                ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (MyHid.DeviceAttributes.ProductID = ProductIDDextera)) OrElse _
                                ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (MyHid.DeviceAttributes.ProductID = ProductIDDextera4K)) OrElse _
                                ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (MyHid.DeviceAttributes.ProductID < &HFFFF)) Then

                                'Device detected.
                                DebugWriteLine("  My device detected")
                                ' Reached for vendor 04B4 with product 00FA, or for vendor 2997
                                ' with a product ID below FFFF; that last clause also covers the
                                ' explicit 0001 and 0004 cases, so product 0002, for example,
                                ' matches through it.
                                RaiseEvent OnDebugReport(Me, "Device detected: ")
                                RaiseEvent OnDebugReport(Me, "  Vendor ID = " & Hex(MyHid.DeviceAttributes.VendorID))
                                RaiseEvent OnDebugReport(Me, "  Product ID = " & Hex(MyHid.DeviceAttributes.ProductID))
                                ' On a match hidHandle stays open, because the capability query
                                ' after the loop still needs it.
                                myDeviceDetected = True
                                myDevicePathName = Devices(memberIndex)
                            Else
                                ' A non-matching handle is closed before the next slot overwrites
                                ' hidHandle.
                                myDeviceDetected = False
                                'Move on to the next device.
                                hidHandle.Close()
                            End If
                        Else
                            'There was a problem retrieving the information.
                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            If (myDeviceDetected) Then RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If
                    'Keep looking until we find the device or there are no devices left to examine.
                    memberIndex += 1
                Loop Until (myDeviceDetected = True Or memberIndex = Devices.Length)
            End If

            If myDeviceDetected Then
                'Register to receive notifications if the device is attached or removed.
                ' A connection registers once: the registration of an earlier one ends here.
                MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
                ' Notifications are tied to the form's Handle, so changes to this path arrive in
                ' WndProc and then in OnDeviceChange.
                success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, Handle, _
                                                    hidGuid, deviceNotificationHandle)

                DebugWriteLine("RegisterForDeviceNotifications = " & success)

                'Learn the capabilities of the device.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                ' The rest of the setup runs only when registration succeeded; otherwise the
                ' method still returns True, with the zero-access handle kept and no new
                ' FileStream created.
                If success Then
                    'Find out if the device is a system mouse or keyboard.
                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                    'Find out if Windows 2000 or Windows XP have set up 
                    'the device's Input report buffer. 
                    GetInputReportBufferSize()

                    'Get a handle for writing Output reports.

                    hidHandle.Close()  'done with the handle from CreateFile.
                    ' Reopened with GENERIC_READ and GENERIC_WRITE because the zero-access handle
                    ' from the scan cannot carry reports; the old handle is closed just before.
                    hidHandle = FileIO.CreateFile(myDevicePathName, FileIO.GENERIC_WRITE Or FileIO.GENERIC_READ, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    'Prepare to read or write to the device.
                    'If the device is a system mouse or keyboard and Windows 2000 or Windows XP
                    'have set up the device's Input report buffer, writing to and reading from the 
                    'device are restricted to access by the API.

                    If hidHandle.IsInvalid() Then
                        ' A failed reopen is taken to mean the system holds the device
                        ' exclusively; hidUsage from GetHidUsage names the device class in the
                        ' message.
                        exclusiveAccess = True
                        RaiseEvent OnDebugReport(Me, "The device is a system " & hidUsage & ".")
                        RaiseEvent OnDebugReport(Me, "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        RaiseEvent OnDebugReport(Me, "Applications can access Feature reports only.")
                    Else
                        exclusiveAccess = False

                        'Set up read & write streams
                        If (MyHid.Capabilities.InputReportByteLength > 0) Then
                            Array.Resize(inputReportBuffer, MyHid.Capabilities.InputReportByteLength)
                            ' SendReports writes output reports through this stream, so a device
                            ' with no input reports gets no stream here; the buffer size equals
                            ' the input report length and writes are synchronous because isAsync
                            ' is False.
                            fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, inputReportBuffer.Length(), False)
                        End If

                        If (MyHid.Capabilities.OutputReportByteLength > 0) Then
                            Array.Resize(outputReportBuffer, MyHid.Capabilities.OutputReportByteLength)
                        End If

                        ' FlushQueue runs after the event and discards input reports the driver
                        ' queued before this point, so the first exchange reads a fresh answer.
                        RaiseEvent OnDeviceConnected(Me, myDevicePathName)
                        MyHid.FlushQueue(hidHandle)


                    End If
                End If
            Else
                If Not logOndiscoveryOnly Then
                    RaiseEvent OnDebugReport(Me, "Device not found.")
                End If
                DebugWriteLine(" Device not found.")
            End If

            ' True also when the read/write reopen failed and exclusiveAccess was set, so the
            ' result alone does not show whether reports can be exchanged.
            Return myDeviceDetected

        Catch ex As Exception
            ' Errors are shown and rethrown; ReadFromDevice rethrows them too, and ExchangeReport
            ' finally turns them into False.
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Same scan and setup as FindTheHid, but a device matches only if, besides passing the ID
    ''' test, its path equals DevicePath, which lets one of the paths returned by ListSYRILIADevice
    ''' be chosen. If the path is absent or its IDs no longer match, every slot is visited and the
    ''' method returns False.
    ''' </summary>
    Public Function Connect(ByVal DevicePath As String, Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean

        Try
            'Find the HID.
            Dim deviceFound As Boolean
            Dim Devices(0 To 127) As String
            Dim inputReportBuffer() As Byte = Nothing
            Dim outputReportBuffer() As Byte = Nothing
            Dim hidGuid As Guid
            Dim memberIndex As Integer
            Dim success As Boolean
            myDeviceDetected = False

            'Get the GUID for all system HIDs.
            Hid.HidD_GetHidGuid(hidGuid)

            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & hidGuid.ToString())

            'Fill an array with the device path names of all attached HIDs.
            deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, Devices)

            'If there is at least one HID, attempt to read the Vendor ID and Product ID 
            'of each device until there is a match or all devices have been examined.

            If deviceFound Then
                memberIndex = 0
                Do
                    'Get a handle to the device.
                    hidHandle = FileIO.CreateFile(Devices(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                                                  IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    DebugWriteLine(MyDebugging.ResultOfAPICall("CreateFile"))
                    DebugWriteLine("  Returned handle: " & hidHandle.ToString)

                    If Not (hidHandle.IsInvalid) Then
                        'The returned handle is valid, 
                        'so find out if this is the device we're looking for.

                        'Set the Size property of DeviceAttributes to the number of bytes in the structure. 
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        'Get the Device Attributes.
                        success = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        If (success) Then
                            'The attributes are available.
                            'Find out if the device matches the one we're looking for.

                            DebugWriteLine("  HIDD_ATTRIBUTES structure filled without error.")
                            DebugWriteLine("  Structure size: " & MyHid.DeviceAttributes.Size)
                            DebugWriteLine("  Vendor ID: " & Hex(MyHid.DeviceAttributes.VendorID))
                            DebugWriteLine("  Product ID: " & Hex(MyHid.DeviceAttributes.ProductID))
                            DebugWriteLine("  Version Number: " & Hex(MyHid.DeviceAttributes.VersionNumber))

                            'Find out if the device matches the one we're looking for.
                            If (((MyHid.DeviceAttributes.VendorID = VendorIDCypress) And _
                                    (MyHid.DeviceAttributes.ProductID = ProductIDCypress)) OrElse _
                                ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (MyHid.DeviceAttributes.ProductID = ProductIDDextera)) OrElse _
                                ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (MyHid.DeviceAttributes.ProductID = ProductIDDextera4K)) OrElse _
                                ((MyHid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (MyHid.DeviceAttributes.ProductID < &HFFFF))) _
                                    AndAlso _
                                            Devices(memberIndex) = DevicePath Then

                                'Device detected.
                                DebugWriteLine("  My device detected")
                                ' Reaching here means the ID test passed and the slot's path
                                ' equals DevicePath as a plain string comparison, so the path must
                                ' be spelled exactly as FindDeviceFromGuid reports it.
                                RaiseEvent OnDebugReport(Me, "Device detected: ")
                                RaiseEvent OnDebugReport(Me, "  Vendor ID = " & Hex(MyHid.DeviceAttributes.VendorID))
                                RaiseEvent OnDebugReport(Me, "  Product ID = " & Hex(MyHid.DeviceAttributes.ProductID))
                                myDeviceDetected = True
                                myDevicePathName = Devices(memberIndex)
                            Else
                                myDeviceDetected = False
                                'Move on to the next device.
                                hidHandle.Close()
                            End If
                        Else
                            'There was a problem retrieving the information.
                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            If (myDeviceDetected) Then RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If
                    'Keep looking until we find the device or there are no devices left to examine.
                    memberIndex += 1
                Loop Until (myDeviceDetected = True Or memberIndex = Devices.Length)
            End If

            ' From here the setup repeats FindTheHid line for line; a change to one should be made
            ' to both.
            If myDeviceDetected Then
                'Register to receive notifications if the device is attached or removed.
                ' A connection registers once: the registration of an earlier one ends here.
                MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
                success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, Handle, _
                                                    hidGuid, deviceNotificationHandle)

                DebugWriteLine("RegisterForDeviceNotifications = " & success)

                'Learn the capabilities of the device.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                If success Then
                    'Find out if the device is a system mouse or keyboard.
                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                    'Find out if Windows 2000 or Windows XP have set up 
                    'the device's Input report buffer. 
                    GetInputReportBufferSize()

                    'Get a handle for writing Output reports.

                    hidHandle.Close()  'done with the handle from CreateFile.
                    hidHandle = FileIO.CreateFile(myDevicePathName, FileIO.GENERIC_WRITE Or FileIO.GENERIC_READ, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    'Prepare to read or write to the device.
                    'If the device is a system mouse or keyboard and Windows 2000 or Windows XP
                    'have set up the device's Input report buffer, writing to and reading from the 
                    'device are restricted to access by the API.

                    If hidHandle.IsInvalid() Then
                        exclusiveAccess = True
                        RaiseEvent OnDebugReport(Me, "The device is a system " & hidUsage & ".")
                        RaiseEvent OnDebugReport(Me, "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        RaiseEvent OnDebugReport(Me, "Applications can access Feature reports only.")
                    Else
                        exclusiveAccess = False

                        'Set up read & write streams
                        If (MyHid.Capabilities.InputReportByteLength > 0) Then
                            Array.Resize(inputReportBuffer, MyHid.Capabilities.InputReportByteLength)
                            fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, inputReportBuffer.Length(), False)
                        End If

                        If (MyHid.Capabilities.OutputReportByteLength > 0) Then
                            Array.Resize(outputReportBuffer, MyHid.Capabilities.OutputReportByteLength)
                        End If

                        RaiseEvent OnDeviceConnected(Me, myDevicePathName)
                        MyHid.FlushQueue(hidHandle)


                    End If
                End If
            Else
                If Not logOndiscoveryOnly Then
                    RaiseEvent OnDebugReport(Me, "Device not found.")
                End If
                DebugWriteLine(" Device not found.")
            End If

            Return myDeviceDetected

        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shared scan that returns the path of every matching HID instead of connecting. It uses its
    ''' own DeviceManagement and Hid instances and touches none of the instance's connection state;
    ''' each handle is opened with zero access and closed once its attributes are read. Returns
    ''' Nothing when no device matches or an exception occurs.
    ''' </summary>
    Public Shared Function ListSYRILIADevice(Optional ByVal logOndiscoveryOnly As Boolean = False) As String()

        ' Starts with one empty slot that ReDim Preserve grows; with matches in slots 3 and 7 the
        ' result is a two-element array holding those two paths.
        Dim ListDeviceFound() As String = {""}
        Dim DeviceFound As Integer = 0
        Dim anyHidFound As Boolean
        Dim Devices(0 To 127) As String
        Dim hidGuid As Guid
        Dim memberIndex As Integer
        Dim DeviceManagement As New DeviceManagement
        Dim Hid As New Hid

        DeviceFound = 0

        Dim MyHandle As SafeFileHandle

        ' Local copies of the instance ID fields, needed because a Shared method cannot read
        ' instance fields.
        Dim VendorIDCypress As Integer = Integer.Parse("04B4", NumberStyles.AllowHexSpecifier)
        Dim ProductIDCypress As Integer = Integer.Parse("00FA", NumberStyles.AllowHexSpecifier)
        Dim VendorIDNIGENI As Integer = Integer.Parse("2997", NumberStyles.AllowHexSpecifier)
        Dim ProductIDDextera As Integer = Integer.Parse("0001", NumberStyles.AllowHexSpecifier)
        Dim ProductIDDextera4k As Integer = Integer.Parse("0004", NumberStyles.AllowHexSpecifier)

        Try
            'Get the GUID for all system HIDs.
            Hid.HidD_GetHidGuid(hidGuid)
            'Fill an array with the device path names of all attached HIDs.
            anyHidFound = DeviceManagement.FindDeviceFromGuid(hidGuid, Devices)

            'If there is at least one HID, attempt to read the Vendor ID and Product ID 
            'of each device until all devices have been examined.
            If anyHidFound Then
                memberIndex = 0
                Do
                    'Get a handle to the device.
                    MyHandle = FileIO.CreateFile(Devices(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                                                 IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                    If Not (MyHandle.IsInvalid) Then

                        'Set the Size property of DeviceAttributes to the number of bytes in the structure. 
                        Hid.DeviceAttributes.Size = Marshal.SizeOf(Hid.DeviceAttributes)
                        'Get the device's attributes.
                        Dim success As Boolean = Hid.HidD_GetAttributes(MyHandle, Hid.DeviceAttributes)

                        If (success) Then


                            ' Same ID test as FindTheHid, with the 2997 clause accepting a product
                            ' ID below FFFF.
                            If ((Hid.DeviceAttributes.VendorID = VendorIDCypress) And _
                                (Hid.DeviceAttributes.ProductID = ProductIDCypress)) OrElse _
                                ((Hid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (Hid.DeviceAttributes.ProductID = ProductIDDextera)) OrElse _
                                ((Hid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                    (Hid.DeviceAttributes.ProductID = ProductIDDextera4K)) OrElse _
                                                ((Hid.DeviceAttributes.VendorID = VendorIDNIGENI) And _
                                                    (Hid.DeviceAttributes.ProductID < &HFFFF)) Then

                                ' DeviceFound is both the next index and the running count: the
                                ' first match keeps the array at one element, the second grows it
                                ' to two.
                                ReDim Preserve ListDeviceFound(DeviceFound)
                                ListDeviceFound(DeviceFound) = Devices(memberIndex)
                                DeviceFound += 1
                                MyHandle.Close()

                            Else
                                'Move on to the next device.
                                MyHandle.Close()
                            End If
                        Else
                            'There was a problem retrieving the information.
                            MyHandle.Close()
                        End If
                    End If
                    'Keep looking until there are no devices left to examine.
                    memberIndex += 1
                Loop Until memberIndex = Devices.Length
            End If

            ' Nothing rather than an empty array signals that no device was found;
            ' GetNumberOfSYRILIADevice and IsDevicePresent test for Nothing.
            If (DeviceFound > 0) Then
                Return ListDeviceFound
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Hid.DisplayException("ListSYRILIADevice", ex)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Count of matching HIDs from a fresh ListSYRILIADevice scan; 0 when none are found or on an
    ''' exception.
    ''' </summary>
    Public Shared Function GetNumberOfSYRILIADevice() As Integer
        Try
            Dim ListofDevice As String() = ListSYRILIADevice()
            If Not ListofDevice Is Nothing Then
                Return ListofDevice.GetLength(0)
            End If

            Return 0
        Catch ex As Exception
            Return 0
        End Try

    End Function

#End Region

#Region "CYPRESS SECTION TO DOWNLOAD THE FIRMWARE"
    ''' <summary>
    ''' Closes the write stream and then the handle, raises OnDeviceDisconnected if a connection was
    ''' open and clears the flag. The field references are kept rather than set to Nothing.
    ''' </summary>
    Private Sub CloseCommunications()
        If (fileStreamdevicedata IsNot Nothing) Then fileStreamdevicedata.Close()
        If (hidHandle IsNot Nothing) AndAlso Not (hidHandle.IsInvalid) Then hidHandle.Close()
        If myDeviceDetected Then
            RaiseEvent OnDeviceDisconnected(Me, myDevicePathName)
        End If
        myDeviceDetected = False
    End Sub

    Private Sub usbDevices_DeviceRemoved(Sender As Object, e As EventArgs)
    End Sub

    Private Sub usbDevices_DeviceAdded(Sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Loads CyBootProgrammer.img into the FX3's RAM through its bootloader, after which the code
    ''' expects the boot programmer to enumerate, as the status text says. Returns False when the
    ''' device is Nothing, the bootloader is not running, the image file is not found or the
    ''' download reports FAILED.
    ''' </summary>
    Private Function PrepareForFirmwareDownload(ByVal CyBootDevice As CyUSB.CyUSBDevice) As Boolean
        If CyBootDevice Is Nothing Then
            Return False
        End If

        ' CType throws InvalidCastException when the device is not a CyFX3Device; there is no
        ' Catch here, so the caller receives it.
        Dim CyBootFX3 As CyUSB.CyFX3Device = CType(CyBootDevice, CyUSB.CyFX3Device)
        If Not CyBootFX3.IsBootLoaderRunning Then
            MessageBox.Show("Please reset your device to download firmware", "Bootloader is not running")
            Return False
        End If

        RaiseEvent OnSYRILIAActionReport(Me, "Downloading Cypress Boot Programmer...")
        ' DoEvents lets the window process pending messages, so the status text can be shown
        ' before the blocking download call.
        Application.DoEvents()

        Dim ErrorCode As CyUSB.FX3_FWDWNLOAD_ERROR_CODE = 0
        ' The image is looked for next to the executable first, then two directory levels above
        ' it.
        Dim File1 As String = Path.Combine(Directory.GetParent(Application.ExecutablePath).FullName, "CyBootProgrammer.img")
        Dim File2 As String = Path.Combine(Directory.GetParent(Application.ExecutablePath).FullName, "..\\..\\CyBootProgrammer.img")

        Dim File As String = Nothing
        If System.IO.File.Exists(File1) Then
            File = File1
        ElseIf System.IO.File.Exists(File2) Then
            File = File2
        Else
            MessageBox.Show("Can't find the file", "CyBootProgrammer.img")
            Return False
        End If

        ErrorCode = CyBootFX3.DownloadFw(File, _
                                         CyUSB.FX3_FWDWNLOAD_MEDIA_TYPE.RAM)

        RaiseEvent OnSYRILIAActionReport(Me, "Programming of Boot Programmer " & CyBootFX3.GetFwErrorString(ErrorCode))
        Application.DoEvents()

        ' Only FAILED stops here; other non-success codes still lead to True, with their text
        ' already reported above.
        If (ErrorCode = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.FAILED) Then
            Return False
        End If

        RaiseEvent OnSYRILIAActionReport(Me, "Waiting for Cypress Boot Programmer device to enumerate....")
        Application.DoEvents()

        Return True

    End Function

    ''' <summary>
    ''' Runs in two stages: PrepareForFirmwareDownload puts the boot programmer in RAM, then this
    ''' polls usbDevices once a second for an FX3 with product ID 0x4720 and hands it to
    ''' DownloadUserImgInSPIEEPROM. Starting from WaitTries 10, the loop waits ten times and scans
    ''' nine times, about ten seconds, before leaving without a report.
    ''' </summary>
    Private Sub DownloadFirmwareInSPIEEPROM(ByVal CyBootDevice As CyUSB.CyUSBDevice)
        Dim CyBootFX3 As CyUSB.CyFX3Device = Nothing
        Dim WaitTries As Integer = 10

        If Not PrepareForFirmwareDownload(CyBootDevice) Then
            Exit Sub
        End If

        Do While True

            Time.Wait(1000)

            WaitTries -= 1
            If (WaitTries = 0) Then
                Exit Sub
            End If

            'see if the device is in bootmode, if so we are done
            For i As Integer = 0 To usbDevices.Count - 1
                ' TryCast yields Nothing for entries that are not FX3 devices, so they are skipped
                ' without an exception.
                CyBootFX3 = TryCast(usbDevices(i), CyUSB.CyFX3Device)
                If (CyBootFX3 IsNot Nothing) AndAlso _
                    (CyBootFX3.ProductID = &H4720) Then
                    Exit For
                End If
                ' Reset so that an FX3 with another product ID, left over from the last entry
                ' checked, does not count as found after the loop.
                CyBootFX3 = Nothing
            Next
            'If the device is not in bootmode yet, 
            'sleep for a while and check again
            If (CyBootFX3 IsNot Nothing) Then
                Exit Do
            End If

        Loop


        DownloadUserImgInSPIEEPROM(CyBootFX3)


    End Sub

    ''' <summary>
    ''' Only SUCCESS returns True. Every other code is reported through OnSYRILIAActionReport and
    ''' returns False.
    ''' </summary>
    Public Function DowloadFx3FirmwareToRAM(ByVal CyBootDevice As CyUSB.CyUSBDevice, _
                                            ByVal Firmware As String) As Boolean
        ' Unlike PrepareForFirmwareDownload, problems here are reported through
        ' OnSYRILIAActionReport rather than message boxes, and the image path is supplied by the
        ' caller.
        If (CyBootDevice Is Nothing) Then Return False
        Dim CyBootFX3 As CyUSB.CyFX3Device = CType(CyBootDevice, CyUSB.CyFX3Device)
        If (CyBootFX3 Is Nothing) Then Return False

        If Not CyBootFX3.IsBootLoaderRunning() Then
            RaiseEvent OnSYRILIAActionReport(Me, "Please reset your device to download firmware")
            Return False
        End If
        If CyBootFX3 Is Nothing Then
            Return False
        End If

        Dim ErrorCode As CyUSB.FX3_FWDWNLOAD_ERROR_CODE = 0

        RaiseEvent OnSYRILIAActionReport(Me, "Programming RAM of " & CyBootFX3.FriendlyName)
        Application.DoEvents()

        ' Uses the RAM media type, whereas DownloadUserImgInSPIEEPROM uses SPIFLASH.
        ErrorCode = CyBootFX3.DownloadFw(Firmware, _
                                        CyUSB.FX3_FWDWNLOAD_MEDIA_TYPE.RAM)

        Application.DoEvents()

        If ErrorCode = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.SUCCESS Then
            Return True
        End If

        ' ErrorCode.ToString gives the enum member name, not the text that GetFwErrorString
        ' returns.
        RaiseEvent OnSYRILIAActionReport(Me, "Firmware Download Error = " & ErrorCode.ToString)
        Return False

    End Function

    ''' <summary>
    ''' Asks for an .img file and writes it to the FX3's SPI flash through the CyUSB download call,
    ''' reporting the outcome text from GetFwErrorString. Because of AndAlso the dialog is not shown
    ''' when Fx3 is Nothing, and that case is also reported as a user cancel.
    ''' </summary>
    Public Sub DownloadUserImgInSPIEEPROM(ByRef Fx3 As CyUSB.CyFX3Device)

        Dim Status As CyUSB.FX3_FWDWNLOAD_ERROR_CODE = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.FAILED

        ' Display the openFileDialog.
        Dim openFileDialog1 As New OpenFileDialog()
        openFileDialog1.Filter = _
            "Firmware Image files (*.img) | *.img"
        If ((Fx3 IsNot Nothing) AndAlso _
            (openFileDialog1.ShowDialog() = DialogResult.OK)) Then

            RaiseEvent OnSYRILIAActionReport(Me, "Programming of SPI FLASH in Progress...")
            Application.DoEvents()
            Status = _
                Fx3.DownloadFw(openFileDialog1.FileName, _
                               CyUSB.FX3_FWDWNLOAD_MEDIA_TYPE.SPIFLASH)

            RaiseEvent OnSYRILIAActionReport(Me, "Programming of SPI FLASH " & Fx3.GetFwErrorString(Status))
            If (1 = 0) Then
                If (Status = CyUSB.FX3_FWDWNLOAD_ERROR_CODE.SUCCESS) Then
                    MsgBox("Programming of SPI FLASH Success!")
                Else
                    MsgBox("Programming of SPI FLASH " & Fx3.GetFwErrorString(Status))
                End If
            End If
            Application.DoEvents()

        Else
            RaiseEvent OnSYRILIAActionReport(Me, "User Cancelled operation")
            Application.DoEvents()

        End If
        openFileDialog1.FileName = ""
    End Sub
    ''' <summary>
    ''' Forwards diagnostic text as OnDebugReport while EnableDebugConsoleWrite is set; nothing is
    ''' written to the console despite the flag's name.
    ''' </summary>
    Public Sub DebugWriteLine(ByVal message As String)
        If (EnableDebugConsoleWrite) Then
            RaiseEvent OnDebugReport(Me, message)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Same match as IsSyriliaPresent, but only over devices Windows lists as not working.
    ''' </summary>
    Public Shared Function IsSyriliaPresentInNonWorkingDevice() As Boolean
        Try
            ' Matching is by substring, so whatever follows the VID and PID part of a PNPDeviceID
            ' does not affect the result; an exception during enumeration gives False.
            Dim devices As List(Of DeviceInfo.Device) = DeviceInfo.Device.GetNonWorkingDevices()
            If (devices IsNot Nothing) Then
                For Each d As DeviceInfo.Device In devices
                    If (d.PNPDeviceID.Contains(SYRILIA_OLD_PNPID)) Then
                        Return True
                    ElseIf (d.PNPDeviceID.Contains(SYRILIA_DEXTERA_PNPID)) Then
                        Return True
                    ElseIf (d.PNPDeviceID.Contains(SYRILIA_DALMEVEL_PNPID)) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same substring match over the full device list, working or not, without opening any device
    ''' handle as ListSYRILIADevice does.
    ''' </summary>
    Public Shared Function IsSyriliaPresent() As Boolean
        Try
            Dim devices As List(Of DeviceInfo.Device) = DeviceInfo.Device.GetAllDevices()
            If (devices IsNot Nothing) Then
                For Each d As DeviceInfo.Device In devices
                    If (d.PNPDeviceID.Contains(SYRILIA_OLD_PNPID)) Then
                        Return True
                    ElseIf (d.PNPDeviceID.Contains(SYRILIA_DEXTERA_PNPID)) Then
                        Return True
                    ElseIf (d.PNPDeviceID.Contains(SYRILIA_DALMEVEL_PNPID)) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "SPILOCATION Function"

    ''' <summary>
    ''' Maps a logical region (EDID, FX3 firmware, FPGA bitstream) to its flash layout after reading
    ''' the SPI type from FX3 register 2: value 0 selects the M25P40 layouts on CommandBuilder and
    ''' value 1 the M25P80 layouts. Another type, an unknown Location, a failed read or an exception
    ''' gives Nothing, which the callers treat as failure.
    ''' </summary>
    Public Function GetDeviceSPILocation(ByVal Location As HIDCommand.SPILocationDesc) As HIDCommand.SPIEPROMLocation
        Dim ErrorCode As HIDCommand.ErrorCode
        Try
            Dim SPIType As Byte = &HFF

            If (CommandBuilder Is Nothing) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("CommandBuilder is nothing!")
                Return Nothing
            End If

            ' HID_PC_EXCEPTION only seeds the loop so its body runs; the register read is tried at
            ' most three times, with no delay between attempts.
            Dim TryCount As Integer = 3
            ErrorCode = HIDCommand.ErrorCode.HID_PC_EXCEPTION
            Do While (TryCount > 0) AndAlso (ErrorCode <> HIDCommand.ErrorCode.HID_ACK)
                ErrorCode = GetFX3Register(2, SPIType)
                TryCount -= 1
            Loop

            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                If (SPIType = 0) Then
                    If (Location = HIDCommand.SPILocationDesc.EDID) Then
                        Return CommandBuilder.EDIDInM25P40
                    ElseIf (Location = HIDCommand.SPILocationDesc.FX3) Then
                        Return CommandBuilder.FX3FirmwareInM25P40
                    ElseIf (Location = HIDCommand.SPILocationDesc.FPGA) Then
                        Return CommandBuilder.FPGABitStreamInM25P40
                    Else
                        Dim AppError As Boolean = False
                        If (AppError) Then MsgBox("Invalid SPI location!")
                        Return Nothing
                    End If
                ElseIf (SPIType = 1) Then
                    If (Location = HIDCommand.SPILocationDesc.EDID) Then
                        Return CommandBuilder.EDIDInM25P80
                    ElseIf (Location = HIDCommand.SPILocationDesc.FX3) Then
                        Return CommandBuilder.FX3FirmwareInM25P80
                    ElseIf (Location = HIDCommand.SPILocationDesc.FPGA) Then
                        Return CommandBuilder.FPGABitStreamInM25P80
                    Else
                        Dim AppError As Boolean = False
                        If (AppError) Then MsgBox("Invalid SPI location!")
                        Return Nothing
                    End If
                Else
                    Dim AppError As Boolean = False
                    If (AppError) Then MsgBox("Unsupported EEPROM")
                    Return Nothing
                End If
            Else
                MessageBoxHIDErrorCode(ErrorCode, RequestType.Read)
                Return Nothing
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Erase SPI
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="NumberOfSectorToErase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SPILocationErase(ByVal Device As HIDCommand.SPILocationDesc, Optional ByVal NumberOfSectorToErase As Integer = 0) As Boolean
        ' Erases a region one sector at a time from its FirstSector, either through LastSector or
        ' through the shorter range NumberOfSectorToErase asks for, and raises progress after each
        ' sector. Returns False when the layout is unavailable, the device answers with an error
        ' other than busy, or an exception occurs.
        Try
            Dim LastSectorToErase As UInt64 = 0
            Dim SPILocation As HIDCommand.SPIEPROMLocation = GetDeviceSPILocation(Device)
            RaiseEvent OnTaskProgression(Me, 0)
            If (SPILocation Is Nothing) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("Unable to get SPI description from usb controller")
                Return False
            End If
            ' With FirstSector 4 and LastSector 11 there are 8 sectors; NumberOfSectorToErase 3
            ' narrows this to sectors 4 to 6, while 0, or a value of 8 or more, keeps the whole
            ' range.
            LastSectorToErase = SPILocation.LastSector
            Dim NumberOfSectors As Integer = SPILocation.LastSector - SPILocation.FirstSector + 1
            If ((NumberOfSectorToErase > 0) AndAlso (NumberOfSectorToErase < NumberOfSectors)) Then
                NumberOfSectors = NumberOfSectorToErase
                LastSectorToErase = NumberOfSectorToErase + SPILocation.FirstSector - 1
            End If
            Dim ErrorCode As HIDCommand.ErrorCode
            Dim EraseCounter As Integer = 0
            ' The loop variable is a Byte, so a sector number above 255 raises an overflow that
            ' the Catch turns into False.
            For CurSector As Byte = CType(SPILocation.FirstSector, Byte) To CType(LastSectorToErase, Byte)
                ErrorCode = HIDCommand.ErrorCode.HID_BUSY
                ' HID_BUSY is retried every 10 ms until another code arrives; a code other than
                ' ACK or BUSY is reported and aborts the erase, leaving the earlier sectors
                ' erased.
                Do While ErrorCode <> HIDCommand.ErrorCode.HID_ACK
                    ErrorCode = EraseSPISector(CurSector)
                    If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) AndAlso _
                        (ErrorCode <> HIDCommand.ErrorCode.HID_BUSY) Then
                        MessageBoxHIDErrorCode(ErrorCode)
                        Return False
                    ElseIf (ErrorCode = HIDCommand.ErrorCode.HID_BUSY) Then
                        Time.Wait(10)
                    End If
                Loop
                ' A fixed 3-second pause follows each acknowledged erase command, so an 8-sector
                ' region takes at least 24 seconds.
                Time.Wait(3000)
                EraseCounter += 1
                ' Progress is the share of sectors done: 1 of 3 gives 33.33, which the Byte
                ' conversion rounds to 33.
                RaiseEvent OnTaskProgression(Me, CType((EraseCounter * 100) / NumberOfSectors, Byte))
                Application.DoEvents()
            Next

            RaiseEvent OnTaskProgression(Me, 100)
            Application.DoEvents()
            Return True
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Dumps a region to Filename: it reads Size bytes starting at FirstAddressActive, moved past
    ''' FPGA_HEADER_SIZE for the FPGA region so the file holds the bitstream without its header, in
    ''' chunks of at most MAX_SPI_READ bytes. The file is created or truncated before reading; a
    ''' device error leaves it closed but partly written.
    ''' </summary>
    Public Function SPILocationSaveAs(ByVal SPILocation As HIDCommand.SPIEPROMLocation, ByVal Filename As String) As Boolean
        Try
            RaiseEvent OnTaskProgression(Me, 0)
            Application.DoEvents()
            If (SPILocation Is Nothing) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("Unable to get SPI description from FX3")
                Return False
            End If

            Dim BinaryStream As IO.BinaryWriter
            ' The Finally below closes this writer on every exit from the inner Try, including the
            ' early Returns.
            BinaryStream = New IO.BinaryWriter(File.Open(Filename, IO.FileMode.Create), System.Text.Encoding.Default)
            ' 59-byte receive buffer; ReadSPIEEPROM may replace it with the parsed answer array,
            ' and only the first ReadLen bytes are written to the file.
            Dim ReadData(58) As Byte
            Dim ImageLenProcessed As UInt64
            Dim StartAddress As UInt64
            Dim ReadLen As Integer
            Dim TotalLen As Long = CType(SPILocation.Size, Long)

            Try
                StartAddress = SPILocation.FirstAddressActive
                ImageLenProcessed = 0
                If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                    StartAddress += HIDCommand.FPGA_HEADER_SIZE
                End If
                Do
                    ' DoEvents pumps window messages during the long transfer, so WndProc can run
                    ' here and a removal message can clear myDeviceDetected partway through.
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1)
                    ReadLen = HIDCommand.MAX_SPI_READ ' 2 byte CRC, byte idx....
                    ' The final chunk is cut to Size minus the bytes already read, so the reads
                    ' stop at the end of the region.
                    If ((ImageLenProcessed + ReadLen) > SPILocation.Size) Then
                        ReadLen = CType(SPILocation.Size - ImageLenProcessed, Integer)
                    End If

                    ' ReadLen is 0 only when Size is 0: the file is left empty and True is
                    ' returned at once.
                    If (ReadLen > 0) Then
                        Dim ErrorCode As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                        ' HID_BUSY is retried immediately, without the 10 ms wait used by the
                        ' erase and program loops.
                        Do While (ErrorCode <> HIDCommand.ErrorCode.HID_ACK)
                            ErrorCode = ReadSPIEEPROM(StartAddress, CType(ReadLen, Byte), ReadData)
                            If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) AndAlso _
                                (ErrorCode <> HIDCommand.ErrorCode.HID_BUSY) Then
                                MessageBoxHIDErrorCode(ErrorCode)
                                Return False
                            End If
                        Loop
                        BinaryStream.Write(ReadData, 0, ReadLen)
                        StartAddress = CType(StartAddress + ReadLen, UInt64)
                        ImageLenProcessed = CType(ImageLenProcessed + ReadLen, UInt64)
                    Else
                        RaiseEvent OnTaskProgression(Me, 100)
                        Return True
                    End If

                    ' Percentage of Size read so far, rounded when converted to Byte.
                    RaiseEvent OnTaskProgression(Me, CType(((ImageLenProcessed * 100) / TotalLen), Byte))
                    Application.DoEvents()
                Loop While ((ImageLenProcessed < SPILocation.Size))

                RaiseEvent OnTaskProgression(Me, 100)
                Application.DoEvents()


            Catch ex As Exception
                Dim AppError As Boolean = False
                If (AppError) Then
                    MsgBox(ex.ToString)
                End If
                Return False
            Finally
                BinaryStream.Close()
            End Try

            Return True
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Erases the whole EDID region, since a sector count of 0 keeps the full range in
    ''' SPILocationErase, and then programs it from EDIDFile. Returns False if either step fails; a
    ''' failed programming step leaves the region erased.
    ''' </summary>
    Public Function UploadEdidToEEPROM(ByVal EDIDFile As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            If (DeviceName <> "") Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " EDID...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing EDID...")
            End If
            If Not SPILocationErase(HIDCommand.SPILocationDesc.EDID, 0) Then
                Return False
            End If
            If (DeviceName <> "") Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " EDID...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming EDID...")
            End If
            If SPILocationProgramFromFile(HIDCommand.SPILocationDesc.EDID, EDIDFile) Then
                If (DeviceName <> "") Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " EDID Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "EDID Programmed!")
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same erase-then-program sequence for the FX3 firmware region, again erasing the full range.
    ''' </summary>
    Public Function UploadUSBControllerFirmwareToEEPROM(ByVal Firmware As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            If (DeviceName <> "") Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " USB Controller...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing USB Controller...")
            End If
            If Not SPILocationErase(HIDCommand.SPILocationDesc.FX3, 0) Then
                Return False
            End If
            If (DeviceName <> "") Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " USB Controller...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming USB Controller...")
            End If
            If SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FX3, Firmware) Then
                If (DeviceName <> "") Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " USB Controller Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "USB Controller Programmed!")
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the FPGA image: it stops the FPGA download on the FX3, erases only the sectors the
    ''' image and its header need, then writes header and image through SPILocationProgramFromFile.
    ''' </summary>
    Public Function UploadVideoProcessorToEEPROM(ByVal Firmware As String, Optional ByVal DeviceName As String = "") As Boolean
        Try
            ' FileInfo.Length throws for a missing file, and the Catch turns that into False
            ' before anything is erased.
            Dim fi As System.IO.FileInfo = New IO.FileInfo(Firmware)
            ' The image follows the location's 256-byte header, which takes flash space too.
            Dim size As Long = fi.Length + HIDCommand.FPGA_HEADER_SIZE
            ' Sectors to erase are that size rounded up to 64 KiB. A 200,000-byte file takes 200,256
            ' bytes: 3 whole sectors (196,608 bytes) plus a 3,648-byte remainder, so 4 sectors.
            Dim sectorToErase As Integer = CType(size \ HIDCommand.SPI_SECTOR_SIZE, Integer)
            If ((size Mod HIDCommand.SPI_SECTOR_SIZE) > 0) Then
                sectorToErase += 1
            End If
            ' StopFPGADownload runs before the erase; its ErrorCode is not checked, so a failure
            ' there does not stop the upload.
            StopFPGADownload()
            If (DeviceName <> "") Then
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing " & DeviceName & " video processor...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Erasing video processor...")
            End If
            If Not SPILocationErase(HIDCommand.SPILocationDesc.FPGA, sectorToErase) Then
                Return False
            End If
            If (DeviceName <> "") Then
                RaiseEvent OnSYRILIAActionReport(Me, "Programming " & DeviceName & " video processor...")
            Else
                RaiseEvent OnSYRILIAActionReport(Me, "Programming video processor...")
            End If
            If SPILocationProgramFromFile(HIDCommand.SPILocationDesc.FPGA, Firmware) Then
                If (DeviceName <> "") Then
                    RaiseEvent OnSYRILIAActionReport(Me, DeviceName & " video processor Programmed!")
                Else
                    RaiseEvent OnSYRILIAActionReport(Me, "video processor Programmed!")
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Compares Filename with a flash region chunk by chunk and returns False at the first
    ''' differing byte. The layout is passed in directly, for example from GetDeviceSPILocation, and
    ''' progress goes to the given ProgressBar rather than to OnTaskProgression.
    ''' </summary>
    Public Function SPILocationVerifyFromFile(ByVal SPILocation As HIDCommand.SPIEPROMLocation, ByRef ProgressBar As ProgressBar, ByVal Filename As String) As Boolean
        Try
            ProgressBar.Value = 0
            Application.DoEvents()
            If (SPILocation Is Nothing) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("Unable to get SPI description from FX3")
                Return False
            End If

            ' Checked before opening, so a missing file gives False without an exception.
            If Not My.Computer.FileSystem.FileExists(Filename) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("Selected file does not exist!")
                Return False
            End If
            Dim BinaryStream As IO.BinaryReader
            ' Opened before the inner Try so that its Finally can close the reader; the early
            ' Return in the size check below also passes through that Finally.
            BinaryStream = New IO.BinaryReader(File.Open(Filename, IO.FileMode.Open), System.Text.Encoding.Default)
            Dim KeepData(58) As Byte
            Dim ReadData(58) As Byte
            Dim ImageLen As Long
            Dim StartAddress As UInt64
            Dim ImageLenProcessed As UInt64
            Dim ReadLen As Integer
            Dim [Error] As Boolean
            Try
                Dim FileInfo As System.IO.FileInfo = New System.IO.FileInfo(Filename)
                ImageLen = FileInfo.Length
                StartAddress = SPILocation.FirstAddressActive
                ImageLenProcessed = 0
                If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                    StartAddress += HIDCommand.FPGA_HEADER_SIZE
                End If

                ' As in the program path, the file must fit within Size; for the FPGA region the
                ' comparison starts after the header.
                If (ImageLen > SPILocation.Size) Then
                    Dim AppError As Boolean = False
                    If (AppError) Then MsgBox("The binary file is too big compare to SPI location!")
                    Return False
                End If

                Do
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1)
                    ReadLen = 0
                    ' Reads up to MAX_SPI_READ bytes from the file; the device is then asked for
                    ' exactly ReadLen bytes at the same address.
                    ReadLen = BinaryStream.Read(KeepData, 0, HIDCommand.MAX_SPI_READ)

                    If (ReadLen > 0) Then
                        Dim ErrorCode As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                        Do While (ErrorCode <> HIDCommand.ErrorCode.HID_ACK)
                            ErrorCode = ReadSPIEEPROM(StartAddress, CType(ReadLen, Byte), ReadData)
                            If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) AndAlso _
                                (ErrorCode <> HIDCommand.ErrorCode.HID_BUSY) Then
                                MessageBoxHIDErrorCode(ErrorCode)
                                Return False
                            End If
                        Loop
                        If ReadData.Length <> KeepData.Length Then [Error] = True
                        ' Only the first ReadLen bytes are compared, because the buffers can still
                        ' hold bytes from an earlier, longer chunk.
                        For i As Integer = 0 To ReadLen - 1
                            If (ReadData(i) <> KeepData(i)) Then
                                [Error] = True
                                Dim AppError As Boolean = False
                                If (AppError) Then
                                    MsgBox(String.Format("Error at Address 0x{0:X6}: Data from EEPROM 0x{1:X2} != Data from File 0x{2:X2}",
                                                         CType(StartAddress + i, UInt64), ReadData(i), KeepData(i)))
                                End If
                                Return False
                            End If
                        Next

                        StartAddress = StartAddress + CType(ReadLen, UInt64)
                        ImageLenProcessed = ImageLenProcessed + CType(ReadLen, UInt64)
                    End If
                    ' Percentage of the file length compared so far.
                    ProgressBar.Value = CType(((ImageLenProcessed * 100) / ImageLen), Integer)
                    Application.DoEvents()
                Loop While ((BinaryStream.BaseStream.Position < BinaryStream.BaseStream.Length) AndAlso (ImageLenProcessed < SPILocation.Size))
                ProgressBar.Value = 100
                Application.DoEvents()


            Catch ex As Exception
                Dim AppError As Boolean = False
                If (AppError) Then
                    MsgBox(ex.ToString)
                End If
                Return False
            Finally
                BinaryStream.Close()

            End Try

            Return True
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes Filename into a region. For the FPGA region a header holding the image length and a
    ''' checksum goes first at FirstAddressActive, and the image follows at FirstAddressActive plus
    ''' FPGA_HEADER_SIZE; other regions receive the file from FirstAddressActive. The region is
    ''' expected to be erased already, which the Upload methods do first, and each chunk of at most
    ''' MAX_SPI_WRITE bytes is retried while the device answers HID_BUSY.
    ''' </summary>
    Public Function SPILocationProgramFromFile(ByVal Device As HIDCommand.SPILocationDesc, ByVal Filename As String) As Boolean
        Try

            RaiseEvent OnTaskProgression(Me, 0)
            Dim SPILocation As HIDCommand.SPIEPROMLocation = GetDeviceSPILocation(Device)
            If (SPILocation Is Nothing) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("Unable to get EEPROM description from SYRILIA DONGLE")
                Return False
            End If

            ' Checked before opening, so a missing file gives False without an exception.
            If Not My.Computer.FileSystem.FileExists(Filename) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("Selected file does not exist!")
                Return False
            End If
            Dim FileInfo As System.IO.FileInfo = New System.IO.FileInfo(Filename)
            Dim ImageLen As Long = FileInfo.Length
            Dim BinaryStream As IO.BinaryReader
            ' Opened before the size check and the header write, which lie outside the inner Try,
            ' so those paths close the reader by hand before returning.
            BinaryStream = New IO.BinaryReader(File.Open(Filename, IO.FileMode.Open), System.Text.Encoding.Default)
            ' 56-byte buffer that first carries the header and is then reused for file chunks;
            ' header bytes 5 to 55 are zero.
            Dim ReadData(55) As Byte
            Dim ImageLenProcessed As UInt64 = 0
            ' This check uses the file length only: the Size of the FPGA location already leaves
            ' out its 256-byte header.
            If (ImageLen > SPILocation.Size) Then
                Dim AppError As Boolean = False
                If (AppError) Then MsgBox("The image file is too big to fit in SPI EEPROM!")
                BinaryStream.Close()
                Return False
            End If
            Dim ErrorCode As HIDCommand.ErrorCode
            Dim StartAddress As UInt64 = SPILocation.FirstAddressActive
            If SPILocation.Dextination = HIDCommand.SPILocationDesc.FPGA Then
                ' Header bytes 0 to 3 hold ImageLen little-endian: 200,000 (0x00030D40) becomes 40
                ' 0D 03 00.
                ReadData(0) = CType(ImageLen And &HFF, Byte)
                ReadData(1) = CType((ImageLen And &HFF00) >> 8, Byte)
                ReadData(2) = CType((ImageLen And &HFF0000) >> 16, Byte)
                ReadData(3) = CType((ImageLen And &HFF000000) >> 24, Byte)
                For Idx As Integer = 0 To 3
                    ' ImageLenProcessed is borrowed here as the byte sum for the checksum and
                    ' reset to 0 before the file is written.
                    ImageLenProcessed += ReadData(Idx)
                Next
                ImageLenProcessed = ImageLenProcessed Mod 256
                ' The checksum byte makes bytes 0 to 4 sum to 0 modulo 256: for 40 0D 03 00 the
                ' sum is 80, so byte 4 is 176 (0xB0).
                ImageLenProcessed = (256 - ImageLenProcessed) Mod 256
                ReadData(4) = CType(ImageLenProcessed, Byte)
                ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                Do While (ErrorCode <> HIDCommand.ErrorCode.HID_ACK)
                    ' The header write sends all 56 bytes of ReadData.
                    ErrorCode = WriteSPIEEPROM(StartAddress, ReadData)
                    If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) AndAlso _
                        (ErrorCode <> HIDCommand.ErrorCode.HID_BUSY) Then
                        MessageBoxHIDErrorCode(ErrorCode)
                        BinaryStream.Close()
                        Return False
                    ElseIf (ErrorCode = HIDCommand.ErrorCode.HID_BUSY) Then
                        Time.Wait(10)
                    End If
                Loop
                'FPGA image stored at next sector.....
                StartAddress += HIDCommand.FPGA_HEADER_SIZE
            End If
            Try
                Dim ReadLen As Integer
                ImageLenProcessed = 0
                Do
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1)
                    ReadLen = 0
                    ' File bytes overwrite the start of ReadData, replacing the header bytes for
                    ' the first chunk.
                    ReadLen = BinaryStream.Read(ReadData, 0, HIDCommand.MAX_SPI_WRITE)

                    If ((ReadLen > 0) AndAlso (ReadData IsNot Nothing) AndAlso (ReadData.Length > 0)) Then
                        ' Only the last chunk can be short. The buffer is trimmed so that
                        ' WriteSPIEEPROM receives exactly the bytes read. The loop then ends
                        ' because the whole file has been read.
                        If (ReadLen <> ReadData.Length) Then
                            ReDim Preserve ReadData(0 To ReadLen - 1)
                        End If
                        ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                        Do While (ErrorCode <> HIDCommand.ErrorCode.HID_ACK)
                            ErrorCode = WriteSPIEEPROM(StartAddress, ReadData)
                            If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) AndAlso _
                                (ErrorCode <> HIDCommand.ErrorCode.HID_BUSY) Then
                                MessageBoxHIDErrorCode(ErrorCode)
                                ' Unlike the header write, this Return leaves closing the reader
                                ' to the Finally.
                                Return False
                            ElseIf (ErrorCode = HIDCommand.ErrorCode.HID_BUSY) Then
                                Time.Wait(10)
                            End If
                        Loop
                        ' Address and count advance by the bytes actually sent; the loop stops at
                        ' end of file or once Size bytes have been written.
                        StartAddress = CType(StartAddress + ReadLen, UInt64)
                        ImageLenProcessed = CType(ImageLenProcessed + ReadLen, UInt64)
                    End If
                    ' Share of the file written so far, rounded by the Byte conversion.
                    RaiseEvent OnTaskProgression(Me, CType(((ImageLenProcessed * 100) / ImageLen), Byte))
                    Application.DoEvents()
                Loop While ((BinaryStream.BaseStream.Position < BinaryStream.BaseStream.Length) AndAlso (ImageLenProcessed < SPILocation.Size))

                RaiseEvent OnTaskProgression(Me, 100)
                Application.DoEvents()


            Catch ex As Exception
                Dim AppError As Boolean = False
                If (AppError) Then
                    MsgBox(ex.ToString)
                End If
                Return False
            Finally
                BinaryStream.Close()

            End Try

            Return True
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Turns an ErrorCode into a readable line: device-side codes keep the "USB3 device return: "
    ''' prefix, while HID_NO_RESPONSE_OR_INVALID, HID_PC_EXCEPTION and unlisted codes replace it
    ''' with a host-side message.
    ''' </summary>
    Private Sub MessageBoxHIDErrorCode(ByVal code As HIDCommand.ErrorCode, Optional ByVal AccessType As RequestType = RequestType.Unspecified)
        Dim strepo As String = "USB3 device return: "
        Select Case (code)
            Case HIDCommand.ErrorCode.HID_ACK
                strepo = strepo & "Acknoledge."
            Case HIDCommand.ErrorCode.HID_BAD_ADDRESS
                strepo = strepo & "Bad Address"
            Case HIDCommand.ErrorCode.HID_BAD_COMMAND
                strepo = strepo & "Invalid commnad number"
            Case HIDCommand.ErrorCode.HID_BAD_PRIM_LEN
                strepo = strepo & "Invalid Primitive Length"
            Case HIDCommand.ErrorCode.HID_BUSY
                strepo = strepo & "Busy"
            Case HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                strepo = "No response receive from HID device or answer is invalid!"
            Case HIDCommand.ErrorCode.HID_PC_EXCEPTION
                strepo = "Application has encounter an unknown error"
            Case HIDCommand.ErrorCode.HID_TOO_BAD
                strepo = strepo & "Too Bad"
            Case HIDCommand.ErrorCode.REQST_BAD_DATA_LEN
                strepo = strepo & "Bad Data request Length!"
            Case HIDCommand.ErrorCode.SPI_COM_FAILED
                strepo = strepo & "SPI communication has failed!"
            Case HIDCommand.ErrorCode.TARGET_I2C_ACK
                strepo = strepo & "No answer received from target I2C device!"
            Case HIDCommand.ErrorCode.TARGET_I2C_COM_FAILED
                strepo = strepo & "I2C communication has failed!"
            Case HIDCommand.ErrorCode.TARGET_I2C_NOT_SUPPORTED
                strepo = strepo & "This feature is currently not supported!"
            Case HIDCommand.ErrorCode.TARGET_REG_ACCESS_NOT_SUPPORTED
                ' AccessType changes the wording for this code alone: Read and Write name the
                ' direction, Unspecified gives a general text.
                If (AccessType = RequestType.Read) Then
                    strepo = strepo & "This register cannot be read!"
                ElseIf (AccessType = RequestType.Write) Then
                    strepo = strepo & "This register cannot be written."
                Else
                    strepo = strepo & "This request access type is not supported."
                End If
            Case HIDCommand.ErrorCode.FPGA_NOT_READY
                strepo = strepo & "The FPGA does not appear to be configured!"
            Case Else
                strepo = "Application has encounter an unknown error"
        End Select
        Dim AppError As Boolean = False
        If (AppError) Then MsgBox(strepo)

    End Sub

    ''' <summary>
    ''' Reads one FX3 register in a single command/answer exchange. RegisterValue is set from the
    ''' first answer parameter on HID_ACK and left as it was otherwise; a failed exchange gives
    ''' HID_NO_RESPONSE_OR_INVALID and an exception gives HID_PC_EXCEPTION.
    ''' </summary>
    Public Function GetFX3Register(ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try
            ' CommandBuilder is Nothing after Terminate; this check reports that as
            ' HID_PC_EXCEPTION.
            If (CommandBuilder Is Nothing) Then
                Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
            End If
            Dim Command As Byte() = CommandBuilder.BuildGetFX3Register(Register)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Dim Params As Byte() = Nothing
                If (CommandBuilder Is Nothing) Then
                    Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
                End If
                Dim ErrorCode As HIDCommand.ErrorCode = CommandBuilder.ParseDeviceAnswer(Answer, Params)
                If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                    RegisterValue = Params(0)
                End If
                Return ErrorCode
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function


    ''' <summary>
    ''' Writes one FX3 register and returns the device's answer code; nothing is read back.
    ''' </summary>
    Public Function SetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            If (CommandBuilder Is Nothing) Then
                Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
            End If
            Dim Command As Byte() = CommandBuilder.BuildSetFX3Register(Register, Value)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                If (CommandBuilder Is Nothing) Then
                    Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
                End If
                Return CommandBuilder.ParseDeviceAnswer(Answer)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads a register of an I2C device behind the FX3, with I2CAddress taken from
    ''' GetHMDIRxMapAddress as in GetVideoInputI2C. There is no CommandBuilder check, so after
    ''' Terminate the NullReferenceException lands in the Catch and gives HID_PC_EXCEPTION, the same
    ''' code the FX3 methods return.
    ''' </summary>
    Public Function GetFX3I2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try
            Dim Command As Byte() = CommandBuilder.BuildGetI2CRegister(I2CAddress, Register)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Dim Params As Byte() = Nothing
                Dim ErrorCode As HIDCommand.ErrorCode = CommandBuilder.ParseDeviceAnswer(Answer, Params)
                If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                    RegisterValue = Params(0)
                End If
                Return ErrorCode
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Writes one register of an I2C device behind the FX3 and returns the answer code, as
    ''' SetFX3Register does.
    ''' </summary>
    Public Function SetFX3I2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            Dim Command As Byte() = CommandBuilder.BuildSetI2CRegister(I2CAddress, Register, Value)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Return CommandBuilder.ParseDeviceAnswer(Answer)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads Len bytes of SPI flash at Address. Data is ByRef and receives the parameter array
    ''' parsed from the answer, so the caller's buffer may be replaced by an array of a different
    ''' size.
    ''' </summary>
    Public Function ReadSPIEEPROM(ByVal Address As UInt64, ByVal Len As Byte, ByRef Data As Byte()) As HIDCommand.ErrorCode
        Try
            Dim Command As Byte() = CommandBuilder.BuildReadSPIEEPROMFX3(Address, Len)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Return CommandBuilder.ParseDeviceAnswer(Answer, Data)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If

            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Sends all of Data in one command, so callers trim the array to the bytes meant for flash
    ''' first, as SPILocationProgramFromFile does with its last chunk.
    ''' </summary>
    Public Function WriteSPIEEPROM(ByVal Address As UInt64, ByVal Data As Byte()) As HIDCommand.ErrorCode
        Try
            Dim Command As Byte() = CommandBuilder.BuildWriteSPIEEPROMFX3(Address, Data)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Dim ReadData As Byte() = Nothing
                Return CommandBuilder.ParseDeviceAnswer(Answer, ReadData)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION

        End Try
    End Function

    ''' <summary>
    ''' Erases one sector by number; HID_BUSY answers are retried by SPILocationErase, not here.
    ''' </summary>
    Public Function EraseSPISector(ByVal Sector As Byte) As HIDCommand.ErrorCode
        Try
            Dim Command As Byte() = CommandBuilder.BuildEraseEEPROMSectorSPIFX3(Sector)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Dim ReadData As Byte() = Nothing
                Return CommandBuilder.ParseDeviceAnswer(Answer, ReadData)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION

        End Try
    End Function

    ''' <summary>
    ''' Writes one FPGA register under the given control byte; a Nothing command from BuildWriteFPGA
    ''' is reported as HID_PC_EXCEPTION before anything is sent.
    ''' </summary>
    Public Function SetFPGARegister(ByVal Control As Byte, ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            Dim Command As Byte() = CommandBuilder.BuildWriteFPGA(Control, Register, New Byte() {Value})
            If (Command Is Nothing) Then
                Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
            End If
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Return CommandBuilder.ParseDeviceAnswer(Answer)
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads one byte from an FPGA register; RegisterValue changes only on HID_ACK.
    ''' </summary>
    Public Function GetFPGARegister(ByVal Control As Byte, ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try

            Dim Command As Byte() = CommandBuilder.BuildReadFPGA(Control, Register, 1)
            Dim Answer As Byte() = Nothing
            If (ExchangeReport(Command, Answer)) Then
                Dim Params As Byte() = Nothing
                Dim ErrorCode As HIDCommand.ErrorCode = CommandBuilder.ParseDeviceAnswer(Answer, Params)
                If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                    RegisterValue = Params(0)
                End If
                Return ErrorCode
            Else
                Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            End If
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Combines two FPGA bytes from control 3: register 1 is the low byte and register 2 the high
    ''' byte, so 0x34 and 0x12 give 0x1234, which is 4660. A failed low read returns False with
    ''' LineRate untouched; a failed high read sets it to 0.
    ''' </summary>
    Public Function GetLineRate(ByRef LineRate As UInt16) As Boolean
        Try
            Dim val As Byte
            Dim register As Byte
            Dim Control As Byte
            Dim ErrorCode As HIDCommand.ErrorCode

            Control = 3

            register = 1 'LSB
            ErrorCode = GetFPGARegister(Control, register, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                LineRate = CType(val, UInt16)
            Else
                Return False
            End If

            register = 2 'MSB
            ErrorCode = GetFPGARegister(Control, register, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                LineRate += CType(val, UInt16) << 8
            Else
                LineRate = 0
                Return False
            End If

            Return True

        Catch ex As Exception
            LineRate = 0
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Extends GetLineRate with register 0x10 as a further low byte, giving 256 times the 16-bit
    ''' value plus that byte: bytes 0x34, 0x12 and 0x56 give 0x123456, which is 1,193,046. A failure
    ''' after the first read sets LineRate to 0.
    ''' </summary>
    Public Function GetLineRatePrecise(ByRef LineRate As Double) As Boolean
        Try
            Dim val As Byte
            Dim register As Byte
            Dim Control As Byte
            Dim ErrorCode As HIDCommand.ErrorCode
            Dim tmp As Double
            Control = &H3

            register = 1 'LSB
            ErrorCode = GetFPGARegister(Control, register, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                LineRate = CType(val, UInt16)
            Else
                Return False
            End If

            register = 2 'MSB
            ErrorCode = GetFPGARegister(Control, register, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                LineRate += CType(val, UInt16) << 8
            Else
                LineRate = 0
                Return False
            End If
            register = &H10
            ErrorCode = GetFPGARegister(Control, register, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                ' The 16-bit part is shifted up one byte as an integer and converted back to
                ' Double, then the third byte is added as the new low byte.
                tmp = CType(CULng(LineRate) << 8, Double)
                LineRate = tmp + val
            Else
                LineRate = 0
                Return False
            End If

            Return True

        Catch ex As Exception
            LineRate = 0
            Return False

        End Try
    End Function

    ''' <summary>
    ''' True when FPGA control 3 register 3 reads back 0xAB; a failed read, another value or an
    ''' exception gives False.
    ''' </summary>
    Public Function IsVideoProcessorLoaded() As Boolean
        Try
            Dim Magic As Byte = &H0
            Dim ErrorCode As HIDCommand.ErrorCode = GetFPGARegister(3, &H3, Magic)
            If ((ErrorCode = HIDCommand.ErrorCode.HID_ACK) AndAlso (Magic = &HAB)) Then
                Return True ' is loaded
            End If
            Return False ' is not loaded
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes 1 to FX3 register 0xFF and waits 2 seconds; the write's ErrorCode is not checked, so
    ''' True means only that no exception was thrown.
    ''' </summary>
    Public Function ResetDevice() As Boolean
        Try
            SetFX3Register(&HFF, 1)
            Time.Wait(2000)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function IsDevicePresent(ByVal DevicePath As String) As Boolean
        Try
            ' A fresh scan on each call; the connection state of this instance is not consulted.
            Dim listOfDEvice() As String = ListSYRILIADevice()
            ' Paths are compared with plain string equality against the list ListSYRILIADevice
            ' returns.
            If ((listOfDEvice IsNot Nothing) AndAlso (listOfDEvice.Length > 0)) Then
                Dim device As String
                For Each device In listOfDEvice
                    If (DevicePath = device) Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the 16-bit line rate into a clock figure and lets HIDCommand.GetFrameRate derive the
    ''' frame rate for format; a result of 0 counts as failure.
    ''' </summary>
    Public Function GetFrameRateSPI(ByVal format As HIDCommand.VideoFormat, ByRef frameRate As UInt16) As Boolean
        Try
            frameRate = 0
            Dim LineRate As UInt16 = 0
            If Not GetLineRate(LineRate) Then
                Return False
            End If

            ' Computed in Double as 1 / (LineRate × 1e-8): LineRate 1000 gives 100,000. LineRate 0
            ' gives infinity here rather than an exception.
            Dim ClkCycle As Double = (1.0 / (LineRate * 10.0E-9)) ' Convert to clock cycle
            frameRate = CType(HIDCommand.GetFrameRate(format, ClkCycle), UInt16)

            If (frameRate > 0) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GetFrameRateSPIPrecise
    ''' </summary>
    ''' <param name="format"></param>
    ''' <param name="frameRate"></param>
    ''' <returns></returns>
    ''' <remarks>Computes the frame rate as a floating-point value</remarks>
    Public Function GetFrameRateSPIPrecise(ByVal format As HIDCommand.VideoFormat, ByRef frameRate As Double) As Boolean
        Try
            frameRate = 0
            Dim LineRate As Double = 0
            If Not GetLineRatePrecise(LineRate) Then
                Return False
            End If
            ' LineRate below 1 or a zero TotalLine would make the divisions below meaningless, so
            ' both are refused with frameRate -1.
            If (LineRate < 1.0) OrElse (format.TotalLine = 0) Then
                frameRate = -1
                Return False
            End If

            ' The 256 cancels the extra byte from GetLineRatePrecise, so this equals the 1 /
            ' (LineRate × 1e-8) figure of GetFrameRateSPI at finer resolution: LineRate 51,200
            ' gives 256 / 0.000512 = 500,000.
            Dim TotalClkPixel As Double = (256 / (LineRate * 10.0E-9)) ' Convert to clock cycle
            If (format.TotalLine <= 0) Then
                frameRate = -1
                Return False
            End If
            ' That figure divided by the total line count: 500,000 over 10,000 lines gives 50.0.
            frameRate = (TotalClkPixel / format.TotalLine)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the frame rate kept by the FX3: register 9 is the high byte and register 10 the low,
    ''' so 0x00 and 0x3C give 60. If register 10 fails, False is returned with frameRate still
    ''' holding the shifted high byte.
    ''' </summary>
    Public Function GetFrameRateFX3(ByRef frameRate As UInt16) As Boolean
        Try
            frameRate = 0
            Dim Rate As Byte
            Dim ErrorCode As HIDCommand.ErrorCode

            ErrorCode = GetFX3Register(9, Rate)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                frameRate = CType(Rate, UInt16) << 8
            Else
                Return False
            End If

            ErrorCode = GetFX3Register(10, Rate)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                frameRate += Rate
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same reads as GetFrameRateFX3, but the first failing ErrorCode is returned instead of False.
    ''' </summary>
    Public Function GetFrameRateFX3ErrorCode(ByRef frameRate As UInt16) As HIDCommand.ErrorCode
        Try
            frameRate = 0
            Dim Rate As Byte
            Dim ErrorCode As HIDCommand.ErrorCode

            ErrorCode = GetFX3Register(9, Rate)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                frameRate = CType(Rate, UInt16) << 8
            Else
                Return ErrorCode
            End If

            ErrorCode = GetFX3Register(10, Rate)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                frameRate += Rate
                Return HIDCommand.ErrorCode.HID_ACK
            End If
            Return ErrorCode
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Fills the active size and lock flag from FX3 registers: 5 and 6 give the active pixels
    ''' (high, low), 7 and 8 the active lines, and bit 0 of register 11 the lock flag; 0x07 0x80
    ''' gives 1920 and 0x04 0x38 gives 1080. The fields are zeroed first, so a failed read returns
    ''' its code with the fields read so far kept; TotalLine is not touched.
    ''' </summary>
    Public Function GetVideoInputFX3(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode
        Try
            Dim ErrorCode As HIDCommand.ErrorCode
            Dim val As Byte
            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0

            ErrorCode = GetFX3Register(5, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                VideoInput.ActivesPixel = CType(val, UInt16) << 8
            Else
                Return ErrorCode
            End If

            ErrorCode = GetFX3Register(6, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                VideoInput.ActivesPixel += val
            Else
                Return ErrorCode
            End If

            ErrorCode = GetFX3Register(7, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                VideoInput.ActiveLinesF0 = CType(val, UInt16) << 8
            Else
                Return ErrorCode
            End If

            ErrorCode = GetFX3Register(8, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                VideoInput.ActiveLinesF0 += val
            Else
                Return ErrorCode
            End If

            ErrorCode = GetFX3Register(11, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                If ((val And &H1) <> 0) Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                End If
            Else
                Return ErrorCode
            End If
            Return ErrorCode
        Catch ex As Exception
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads the same figures from the HDMI map of the receiver over I2C, at the address
    ''' GetHMDIRxMapAddress returns for HDMI. Register 7 carries the lock bits under mask 0xA0 and,
    ''' in its low 5 bits, the high part of the width, with register 8 as the low byte; registers 9
    ''' and 10 give the active lines the same way, and registers 38 and 39 the total line count,
    ''' which is then halved.
    ''' </summary>
    Public Function GetVideoInputI2C(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode
        Try
            Dim val As Byte
            Dim map As Byte
            Dim ErrorCode As HIDCommand.ErrorCode
            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0

            map = GetHMDIRxMapAddress(HIDCommand.HDMIRxMap.HDMI)
            ErrorCode = GetFX3I2CRegister(map, 7, val)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                ' If neither bit of 0xA0 is set, the input counts as unlocked and HID_ACK is
                ' returned with the sizes left at 0.
                If ((val And &HA0) <> 0) Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                    Return HIDCommand.ErrorCode.HID_ACK
                End If
                VideoInput.ActivesPixel = (CType((val And &H1F), UInt16) << 8)

                ErrorCode = GetFX3I2CRegister(map, 8, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If
                VideoInput.ActivesPixel += val

                ErrorCode = GetFX3I2CRegister(map, 9, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If
                VideoInput.ActiveLinesF0 = (CType((val And &H1F), UInt16) << 8)

                ErrorCode = GetFX3I2CRegister(map, 10, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If
                VideoInput.ActiveLinesF0 += val

                ErrorCode = GetFX3I2CRegister(map, 11, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If

                ErrorCode = GetFX3I2CRegister(map, 12, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If
                VideoInput.TotalLine = 0
                ErrorCode = GetFX3I2CRegister(map, 38, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If
                ' The total count uses the low 6 bits of register 38 as its high byte: 0x08 and
                ' 0xCA give 0x8CA, which is 2250, halved below to 1125.
                VideoInput.TotalLine = (CType((val And &H3F), UInt16) << 8)

                ErrorCode = GetFX3I2CRegister(map, 39, val)
                If (ErrorCode <> HIDCommand.ErrorCode.HID_ACK) Then
                    Return ErrorCode
                End If
                VideoInput.TotalLine += val
                ' The division yields a Double that is rounded back to UInt16, so an odd count
                ' such as 2251 becomes 1126 by round-half-to-even.
                VideoInput.TotalLine = VideoInput.TotalLine / 2
            Else
                Return ErrorCode
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Major/minor pair filled by GetUSB3ControllerVersion and GetVideoProcessorVersion, both of
    ''' which start it at 0.0.
    ''' </summary>
    Public Structure version
        Public Major As Byte
        Public Minor As Byte
        Public Sub New(ByVal Major As Byte, ByVal Minor As Byte)
            Me.Major = Major
            Me.Minor = Minor
        End Sub
    End Structure

    ''' <summary>
    ''' FX3 register 0 gives Major and register 1 gives Minor, read only after Major was
    ''' acknowledged. The fields of the ByRef structure are passed ByRef, so GetFX3Register writes
    ''' straight into the caller's value.
    ''' </summary>
    Public Function GetUSB3ControllerVersion(ByRef version As version) As HIDCommand.ErrorCode
        Try
            version.Major = 0
            version.Minor = 0
            Dim ErrorCode As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            ErrorCode = GetFX3Register(0, version.Major)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                ErrorCode = GetFX3Register(1, version.Minor)
            End If
            Return ErrorCode
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message) 'report if exception happens
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' FX3 register 3 packs the version as two nibbles, so 0x21 gives 2.1. A value of 0xFF leaves
    ''' 0.0 while the method still returns HID_ACK.
    ''' </summary>
    Public Function GetVideoProcessorVersion(ByRef version As version) As HIDCommand.ErrorCode
        Try
            Dim data As Byte = 0
            version.Major = 0
            version.Minor = 0
            Dim ErrorCode As HIDCommand.ErrorCode = GetFX3Register(3, data)
            If ((ErrorCode = HIDCommand.ErrorCode.HID_ACK) AndAlso (data <> &HFF)) Then
                version.Major = CType(((data And &HF0) >> 4), Byte)
                version.Minor = CType(data And &HF, Byte)
            End If
            Return ErrorCode
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message) 'report if exception happens
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Reads FPGA control 3 register 4 and sets isOK from bit 0; isOK stays False after a failed
    ''' read.
    ''' </summary>
    Public Function IsVideoProcessorOK(ByRef isOK As Boolean) As HIDCommand.ErrorCode
        Try
            Dim control As Byte = &H3
            Dim register As Byte = &H4
            Dim data As Byte = 0
            isOK = False
            Dim ErrorCode As HIDCommand.ErrorCode = GetFPGARegister(control, register, data)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                If ((data And &H1) <> 0) Then
                    isOK = True
                End If
            End If
            Return ErrorCode
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message) 'report if exception happens
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' FX3 register 12 read as one byte; version is left unchanged unless the read is acknowledged.
    ''' </summary>
    Public Function GetEDIDVersion(ByRef version As Byte) As HIDCommand.ErrorCode
        Try
            Dim data As Byte = 0
            Dim ErrorCode As HIDCommand.ErrorCode = GetFX3Register(12, data)
            If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
                version = data
            End If
            Return ErrorCode
        Catch ex As Exception
            RaiseEvent OnDebugReport(Me, "Exception: " & ex.Message) 'report if exception happens
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

#End Region

#Region "  Read and Write to the Device  "
    ''' <summary>
    ''' Copies a command into one output report and writes it through fileStreamdevicedata. Byte 0
    ''' is report ID 0 and the command follows: with a 65-byte report up to 64 command bytes go out,
    ''' longer commands are cut and shorter ones padded with zeros. Returns True only after a
    ''' successful write.
    ''' </summary>
    Private Function SendReports(ByVal ReportByte() As Byte) As Boolean
        Try
            Dim BytesToCopy As Integer
            Dim byte_index As Integer
            Dim s As String
            Dim success As Boolean = False
            Dim outputReportBuffer() As Byte = Nothing
            If ((ReportByte Is Nothing) OrElse (ReportByte.Length < 1)) Then
                Return False
            End If
            If Not (hidHandle.IsInvalid) Then
                If MyHid.Capabilities.OutputReportByteLength > 0 Then
                    Array.Resize(outputReportBuffer, MyHid.Capabilities.OutputReportByteLength)
                    outputReportBuffer(0) = 0
                    BytesToCopy = outputReportBuffer.Length - 1
                    If ReportByte.Length < BytesToCopy Then BytesToCopy = ReportByte.Length
                    Array.Copy(ReportByte, 0, outputReportBuffer, 1, BytesToCopy)

                    ' A stream that cannot write means the connection is unusable, so it is closed
                    ' and myDeviceDetected cleared.
                    If fileStreamdevicedata.CanWrite Then
                        Try
                            fileStreamdevicedata.Write(outputReportBuffer, 0, outputReportBuffer.Length())
                            success = True
                        Catch ex As Exception
                            success = False
                        End Try
                    Else
                        CloseCommunications()
                        RaiseEvent OnDebugReport(Me, "The attempt to read an Input report has failed.")
                    End If
                    If success Then
                        RaiseEvent OnDebugReport(Me, "An Output report has been written.")
                        RaiseEvent OnTxReport(Me, outputReportBuffer)
                        s = "[TX]:"
                        For byte_index = 1 To UBound(outputReportBuffer)
                            s = s & " " & String.Format("{0:X2}", outputReportBuffer(byte_index))
                        Next byte_index
                        Return True
                    Else
                        RaiseEvent OnDebugReport(Me, "The attempt to write an Output report failed.")
                    End If
                Else
                    RaiseEvent OnDebugReport(Me, "The HID doesn't have an Output report.")
                End If
                success = False
            Else
                RaiseEvent OnDebugReport(Me, "Invalid handle. The device is probably a system mouse or keyboard.")
                RaiseEvent OnDebugReport(Me, "No attempt to write an Output report or read an Input report was made.")
            End If
            Return False
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the answer to the last output report. When myDeviceDetected is False it first calls
    ''' FindTheHid, which connects to the first matching device rather than to a path chosen through
    ''' Connect; the read itself is done by ReceivedReports.
    ''' </summary>
    Private Function ReadFromDevice(ByRef Answer() As Byte) As Boolean
        DebugWriteLine("")
        DebugWriteLine("***** HID Test Report *****")
        DebugWriteLine(Today & ": " & TimeOfDay)

        Answer = Nothing
        Try

            If Not myDeviceDetected Then myDeviceDetected = FindTheHid()

            'Find port and read endpoint
            If myDeviceDetected Then
                Return ReceivedReports(Answer)
            End If
            Return False
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Function

    ' function name: ReceivedReports()
    ' purpose:       Read an Input report from the device if it has Input reports. 
    ' arguments:     Answer receives the report data without the report ID.
    ' return value:  True if a report was read
    Private Function ReceivedReports(ByRef Answer() As Byte) As Boolean
        Try
            Dim success As Boolean = False
            Answer = Nothing

            If Not (hidHandle.IsInvalid) Then
                'The device is a HID to which we have an open handle.

                'Use a variable as in index to access only the required bytes of inputReportBuffer. 
                Dim byte_index As Integer
                Dim s As String
                Dim inputReportBuffer() As Byte = Nothing

                If MyHid.Capabilities.InputReportByteLength > 0 Then
                    success = False

                    Array.Resize(inputReportBuffer, MyHid.Capabilities.InputReportByteLength)
                    ' The report is fetched by MyHid.GetInputReportViaControlTransfer on hidHandle
                    ' rather than read from fileStreamdevicedata.
                    success = MyHid.GetInputReportViaControlTransfer(hidHandle, inputReportBuffer)
                    If success Then
                        RaiseEvent OnRxReport(Me, inputReportBuffer)

                        ' Display the report data
                        s = "[RX]:"

                        For byte_index = 1 To UBound(inputReportBuffer)

                            s = s & " " & String.Format("{0:X2} ", inputReportBuffer(byte_index))
                        Next byte_index
                        ' Answer drops byte 0, the report ID: a 65-byte input report yields a
                        ' 64-byte Answer.
                        Dim Len As Integer = inputReportBuffer.Length() - 1
                        ReDim Answer(0 To Len - 1)
                        Array.Copy(inputReportBuffer, 1, Answer, 0, Len)
                        Return True
                    Else
                        RaiseEvent OnDebugReport(Me, "The attempt to read an Input report has failed.")
                    End If
                Else
                    RaiseEvent OnDebugReport(Me, "No attempt to read an Input report was made.")
                    RaiseEvent OnDebugReport(Me, "The HID doesn't have an Input report.")
                End If
            Else
                RaiseEvent OnDebugReport(Me, "Invalid handle. The device is probably a system mouse or keyboard.")
                RaiseEvent OnDebugReport(Me, "No attempt to write an Output report or read an Input report was made.")
            End If
            Return False
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' One request/response step in which the read happens only if the write succeeded. Exceptions
    ''' rethrown by SendReports or ReadFromDevice end here as False, which the command methods
    ''' report as HID_NO_RESPONSE_OR_INVALID.
    ''' </summary>
    Private Function ExchangeReport(ByVal Command() As Byte, ByRef Answer() As Byte) As Boolean
        Try

            Dim success As Boolean
            'transfer report to device
            success = SendReports(Command)    'out report

            If (success) Then
                Return ReadFromDevice(Answer)
            End If

            Return False
        Catch ex As Exception
            Dim AppError As Boolean = False
            If (AppError) Then
                MsgBox(ex.ToString)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases the stream, the handle and the notification registration but keeps the helper
    ''' objects, so Connect or Startup can reconnect afterwards.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            CloseCommunications()
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)

        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' CloseConnection followed by Terminate; after this the instance cannot reconnect.
    ''' </summary>
    Public Sub Shutdown()
        Try
            CloseCommunications()
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
            Terminate()
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Raises a report on systems older than Windows XP and changes no state.
    ''' </summary>
    Private Sub InitializeDisplay()

        Try
            ' Report the lack of Input and Output reports.
            If Not (MyHid.IsWindowsXpOrLater()) Then
                RaiseEvent OnDebugReport(Me, "OOops We cannot force input and output reports")
            End If
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates fresh Hid and HIDCommand objects and connects to the first matching device through
    ''' FindTheHid; Connect is the way to pick a particular path.
    ''' </summary>
    Public Function Startup() As Boolean
        Try
            MyHid = New Hid

            InitializeDisplay()

            CommandBuilder = New HIDCommand

            Return FindTheHid()
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try

    End Function

    ''' <summary> 
    ''' Discover device changes.
    ''' </summary> 
    ''' <param name="m"></param> 
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base WndProc runs after the device-change handling for every message; an exception
        ' from OnDeviceChange skips it and propagates.
        Try
            ' The OnDeviceChange routine processes WM_DEVICECHANGE messages.
            If (m.Msg = &H219) Then
                OnDeviceChange(m)
            End If
            ' Let the base form process the message.
            MyBase.WndProc(m)
        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    Private Sub GetInputReportBufferSize()
        Try
            Dim inputBufferSize As Integer
            MyHid.GetNumberOfInputBuffers(hidHandle, inputBufferSize)

        Catch ex As Exception
            Hid.DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Read-modify-write of FX3 register 4: bit 0 is set and the other bits are written back
    ''' unchanged, so 0x04 read becomes 0x05 written. A failed read returns its code without
    ''' writing.
    ''' </summary>
    Public Function StopFPGADownload() As HIDCommand.ErrorCode
        Dim Register As Byte
        Dim ErrorCode As HIDCommand.ErrorCode
        ErrorCode = GetFX3Register(4, Register)
        If (ErrorCode = HIDCommand.ErrorCode.HID_ACK) Then
            Register = CType(Register Or 1, Byte)
        Else
            Return ErrorCode
        End If
        Return SetFX3Register(4, Register)
    End Function

    ''' <summary>
    ''' Maps a receiver map name to the I2C address passed as I2CAddress to the FX3 I2C methods, as
    ''' GetVideoInputI2C does; HDMI is 0x80, for example. An enum value not listed throws rather
    ''' than returning a default.
    ''' </summary>
    Public Function GetHMDIRxMapAddress(ByVal map As HIDCommand.HDMIRxMap) As Byte
        Select Case map
            Case HIDCommand.HDMIRxMap.LUT
                Return &H98
            Case HIDCommand.HDMIRxMap.HDMI
                Return &H80
            Case HIDCommand.HDMIRxMap.HDMIEDID
                Return &H7C
            Case HIDCommand.HDMIRxMap.Repeater
                Return &H4C
            Case HIDCommand.HDMIRxMap.CEC
                Return &H64
            Case HIDCommand.HDMIRxMap.CP
                Return &H6C
            Case HIDCommand.HDMIRxMap.DDCsSX
                Return &H68
            Case HIDCommand.HDMIRxMap.DDCsHDP
                Return &H44
        End Select
        Throw New Exception("GetGUISelectedHMDIRxMapAddress: cbxHDMIRxMap as an invalid index!:")
    End Function

#End Region

End Class
