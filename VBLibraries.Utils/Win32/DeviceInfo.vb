' Windows implementation of the Plug and Play device list: WMI (System.Management).

Namespace DeviceInfo

    ''' <summary>
    ''' A Plug and Play device as listed by WMI's Win32_PnPEntity.
    ''' </summary>
    Public Class Device

        Public Property PNPDeviceID As String

        Public Shared Function GetAllDevices() As List(Of Device)
            Return Query("SELECT PNPDeviceID FROM Win32_PnPEntity")
        End Function

        ''' <summary>
        ''' The devices Device Manager reports with a problem code.
        ''' </summary>
        Public Shared Function GetNonWorkingDevices() As List(Of Device)
            Return Query("SELECT PNPDeviceID FROM Win32_PnPEntity WHERE ConfigManagerErrorCode <> 0")
        End Function

        Private Shared Function Query(ByVal wql As String) As List(Of Device)
            Dim devices As New List(Of Device)
            Using searcher As New ManagementObjectSearcher(wql)
                Using results As ManagementObjectCollection = searcher.Get()
                    For Each entity As ManagementBaseObject In results
                        Using entity
                            Dim id As Object = entity("PNPDeviceID")
                            devices.Add(New Device With {.PNPDeviceID = If(id Is Nothing, String.Empty, id.ToString())})
                        End Using
                    Next
                End Using
            End Using
            Return devices
        End Function

    End Class

End Namespace
