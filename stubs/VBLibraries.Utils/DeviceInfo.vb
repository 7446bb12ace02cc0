' Stand-in for the WMI plug-and-play device list: the simulated units of the units file.
Namespace DeviceInfo

    Public Class Device
        Public Property PNPDeviceID As String

        Public Shared Function GetAllDevices() As List(Of Device)
            Return SimulatedUnit.All().ConvertAll(Function(u) New Device With {.PNPDeviceID = u.PnpDeviceID})
        End Function

        ''' <summary>The units the file marks as not working.</summary>
        Public Shared Function GetNonWorkingDevices() As List(Of Device)
            Return SimulatedUnit.All().FindAll(Function(u) Not u.Working).ConvertAll(Function(u) New Device With {.PNPDeviceID = u.PnpDeviceID})
        End Function
    End Class

End Namespace
