' Stand-in for the USB controller maker's CyUSB library: the devices of its driver class are the
' simulated units (stubs/VBLibraries.Utils/SimulatedUnit.vb) whose USB controller waits in its
' bootloader, and a firmware download loads the image into the unit's RAM or SPI flash.

Public Class CyConst
    Public Const DEVICES_CYUSB As Byte = 1
    Private Shared ClassGuid As Guid

    Public Shared Sub SetClassGuid(ByVal guid As String)
        ClassGuid = New Guid(guid)
    End Sub
End Class

Public Enum FX3_FWDWNLOAD_MEDIA_TYPE
    RAM
    SPIFLASH
End Enum

Public Enum FX3_FWDWNLOAD_ERROR_CODE
    SUCCESS = 0
    FAILED
    FILE_NOT_FOUND
    EMPTY_FILE
    IMAGE_TOO_BIG
    NOT_IN_BOOTLOADER
End Enum

Public Class CyUSBDevice
    Public ReadOnly Property FriendlyName As String
    Public ReadOnly Property ProductID As Integer

    Friend Sub New(ByVal friendlyName As String, ByVal productID As Integer)
        Me.FriendlyName = friendlyName
        Me.ProductID = productID
    End Sub
End Class

Public Class CyFX3Device
    Inherits CyUSBDevice

    Private ReadOnly Unit As SimulatedUnit

    Friend Sub New(ByVal unit As SimulatedUnit)
        MyBase.New("USB BootLoader Device " & unit.Serial, &HF3)
        Me.Unit = unit
    End Sub

    Public Function IsBootLoaderRunning() As Boolean
        Return Unit.Bootloader AndAlso SimulatedUnit.All().Contains(Unit)
    End Function

    ''' <summary>
    ''' Loads the image into the unit's RAM, where the firmware starts and the unit leaves its
    ''' bootloader, or into its SPI flash from address 0.
    ''' </summary>
    Public Function DownloadFw(ByVal fileName As String, ByVal media As FX3_FWDWNLOAD_MEDIA_TYPE) As FX3_FWDWNLOAD_ERROR_CODE
        If Not IsBootLoaderRunning() Then Return FX3_FWDWNLOAD_ERROR_CODE.NOT_IN_BOOTLOADER
        If fileName Is Nothing OrElse Not IO.File.Exists(fileName) Then Return FX3_FWDWNLOAD_ERROR_CODE.FILE_NOT_FOUND
        Dim image() As Byte = IO.File.ReadAllBytes(fileName)
        If image.Length = 0 Then Return FX3_FWDWNLOAD_ERROR_CODE.EMPTY_FILE
        SyncLock Unit
            If media = FX3_FWDWNLOAD_MEDIA_TYPE.RAM Then
                Unit.RamImage = image
                Unit.Bootloader = False
            ElseIf image.Length > Unit.Flash.Length Then
                Return FX3_FWDWNLOAD_ERROR_CODE.IMAGE_TOO_BIG
            Else
                Array.Copy(image, Unit.Flash, image.Length)
            End If
        End SyncLock
        Return FX3_FWDWNLOAD_ERROR_CODE.SUCCESS
    End Function

    Public Function GetFwErrorString(ByVal code As FX3_FWDWNLOAD_ERROR_CODE) As String
        Select Case code
            Case FX3_FWDWNLOAD_ERROR_CODE.SUCCESS : Return "Succeeded"
            Case FX3_FWDWNLOAD_ERROR_CODE.FILE_NOT_FOUND : Return "Failed: image file not found"
            Case FX3_FWDWNLOAD_ERROR_CODE.EMPTY_FILE : Return "Failed: image file is empty"
            Case FX3_FWDWNLOAD_ERROR_CODE.IMAGE_TOO_BIG : Return "Failed: image is larger than the flash"
            Case FX3_FWDWNLOAD_ERROR_CODE.NOT_IN_BOOTLOADER : Return "Failed: the bootloader is not running"
        End Select
        Return "Failed"
    End Function
End Class

''' <summary>
''' The devices of the driver class: one CyFX3Device per unit in its bootloader.
''' </summary>
Public Class USBDeviceList
    Public Event DeviceAttached As EventHandler
    Public Event DeviceRemoved As EventHandler

    Private Shared ReadOnly Devices As New Dictionary(Of SimulatedUnit, CyFX3Device)

    Public Sub New(ByVal deviceMask As Byte)
    End Sub

    Private Function Current() As List(Of CyFX3Device)
        SyncLock Devices
            Return SimulatedUnit.All().FindAll(Function(u) u.Bootloader).ConvertAll(
                Function(u)
                    If Not Devices.ContainsKey(u) Then Devices(u) = New CyFX3Device(u)
                    Return Devices(u)
                End Function)
        End SyncLock
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Current().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As CyUSBDevice
        Get
            Return Current()(index)
        End Get
    End Property
End Class
