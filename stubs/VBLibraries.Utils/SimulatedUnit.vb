' Stand-in for the capture units themselves: each line of the units file (stubs/units.txt, or
' the file $SYRILIA_UNITS names) is a unit that answers the HIDCommand protocol with its
' registers, its HDMI receiver and its SPI flash. A unit keeps its state for the life of the
' process, while its line in the file stays.
Public Class SimulatedUnit

    Public Const HID_CLASS_GUID As String = "4d1e55b2-f16f-11cf-88cb-001111000030"
    Private Shared ReadOnly I2CAddresses() As Byte = {&H98, &H80, &H7C, &H4C, &H64, &H6C, &H68, &H44}

    Public Serial As String
    Public ProductID As Integer
    Public Usb As Integer
    Public Bootloader As Boolean
    Public Working As Boolean
    Public Width, Height, TotalLines As Integer
    Public FrameRate As Double
    Public FX3Major, FX3Minor, VideoProcessor, EDIDVersion, FlashType As Byte
    Public Flash() As Byte
    Public RamImage() As Byte
    Public FX3Control As Byte
    Public FPGARegisters As New Dictionary(Of Integer, Byte)
    Public I2CRegisters As New Dictionary(Of Integer, Byte)
    Private Line As String

    Private Shared Known As New Dictionary(Of String, SimulatedUnit)
    Private Shared LoadedText As String
    Private Shared Loaded As New List(Of SimulatedUnit)

    Public Shared ReadOnly Property UnitsFile As String
        Get
            Dim named As String = Environment.GetEnvironmentVariable("SYRILIA_UNITS")
            If Not String.IsNullOrEmpty(named) Then Return named
            Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
            Do While folder IsNot Nothing
                If File.Exists(Path.Combine(folder, "stubs", "units.txt")) Then Return Path.Combine(folder, "stubs", "units.txt")
                folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Return Nothing
        End Get
    End Property

    ''' <summary>Every unit of the units file, as it reads now.</summary>
    Public Shared Function All() As List(Of SimulatedUnit)
        SyncLock Known
            Dim text As String = ""
            Try
                text = File.ReadAllText(UnitsFile)
            Catch ex As Exception
            End Try
            If text <> LoadedText Then
                LoadedText = text
                Loaded = New List(Of SimulatedUnit)
                For Each l As String In text.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim words() As String = l.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    If words.Length = 0 OrElse words(0) <> "unit" Then Continue For
                    Dim keys As New Dictionary(Of String, String)
                    For Each w As String In words
                        If w.Contains("=") Then keys(w.Substring(0, w.IndexOf("="c))) = w.Substring(w.IndexOf("="c) + 1)
                    Next
                    Dim serial As String = If(keys.ContainsKey("serial"), keys("serial"), "UNIT" & Loaded.Count)
                    If Not Known.ContainsKey(serial) Then Known(serial) = New SimulatedUnit()
                    Dim unit As SimulatedUnit = Known(serial)
                    If unit.Line <> l Then unit.Configure(serial, keys, l)
                    Loaded.Add(unit)
                Next
            End If
            Return New List(Of SimulatedUnit)(Loaded)
        End SyncLock
    End Function

    ''' <summary>The units Windows enumerates as HID devices: working and out of their bootloader.</summary>
    Public Shared Function Running() As List(Of SimulatedUnit)
        Return All().FindAll(Function(u) u.Working AndAlso Not u.Bootloader)
    End Function

    Private Shared Function Key(ByVal keys As Dictionary(Of String, String), ByVal name As String, ByVal fallback As String) As String
        If keys.ContainsKey(name) Then Return keys(name)
        Return fallback
    End Function

    Private Shared Function Version(ByVal text As String) As Byte()
        Dim parts() As String = text.Split("."c)
        Return New Byte() {CByte(parts(0)), CByte(If(parts.Length > 1, parts(1), "0"))}
    End Function

    Private Sub Configure(ByVal serial As String, ByVal keys As Dictionary(Of String, String), ByVal line As String)
        Me.Line = line
        Me.Serial = serial
        ProductID = Convert.ToInt32(Key(keys, "pid", "0004"), 16)
        Usb = CInt(Key(keys, "usb", "3"))
        Bootloader = Key(keys, "mode", "running") = "bootloader"
        Working = Key(keys, "working", "yes") = "yes"
        Width = 0 : Height = 0 : FrameRate = 0 : TotalLines = 0
        Dim input As String = Key(keys, "input", "none")
        If input <> "none" Then
            Dim size() As String = input.Split("@"c)(0).Split("x"c)
            Width = CInt(size(0))
            Height = CInt(size(1))
            FrameRate = Double.Parse(input.Split("@"c)(1), Globalization.CultureInfo.InvariantCulture)
            Select Case Height
                Case 480 : TotalLines = 525
                Case 576 : TotalLines = 625
                Case 720 : TotalLines = 750
                Case 1080 : TotalLines = 1125
                Case 2160 : TotalLines = 2250
                ' Heights outside the five listed formats get 45 extra blanking lines here; a real
                ' source's total line count depends on the timing standard it follows, so it can
                ' differ from this.
                Case Else : TotalLines = Height + 45
            End Select
        End If
        Dim fx3() As Byte = Version(Key(keys, "fx3", "1.0"))
        FX3Major = fx3(0) : FX3Minor = fx3(1)
        Dim fpga As String = Key(keys, "fpga", "none")
        VideoProcessor = &HFF
        If fpga <> "none" Then VideoProcessor = CByte((Version(fpga)(0) << 4) Or Version(fpga)(1))
        EDIDVersion = CByte(Key(keys, "edid", "1"))
        FlashType = If(Key(keys, "flash", "M25P80") = "M25P40", CByte(0), CByte(1))
        Dim flashSize As Integer = If(FlashType = 0, 8, 16) * HIDCommand.SPI_SECTOR_SIZE
        If Flash Is Nothing OrElse Flash.Length <> flashSize Then
            ReDim Flash(flashSize - 1)
            For i As Integer = 0 To flashSize - 1
                Flash(i) = &HFF
            Next
        End If
    End Sub

    ''' <summary>The Windows device path of the unit's HID interface.</summary>
    Public ReadOnly Property HidPath As String
        Get
            Return String.Format("\\?\hid#vid_2997&pid_{0:x4}#{1}#{{{2}}}", ProductID, Serial.ToLower(), HID_CLASS_GUID)
        End Get
    End Property

    ''' <summary>The plug-and-play id: the USB controller's bootloader until firmware runs.</summary>
    Public ReadOnly Property PnpDeviceID As String
        Get
            If Bootloader Then Return "USB\VID_04B4&PID_00F3\" & Serial
            Return String.Format("USB\VID_2997&PID_{0:X4}\{1}", ProductID, Serial)
        End Get
    End Property

    ''' <summary>The video processor runs once loaded, until its download is stopped.</summary>
    Public ReadOnly Property VideoProcessorLoaded As Boolean
        Get
            Return VideoProcessor <> &HFF AndAlso (FX3Control And 1) = 0
        End Get
    End Property

    ''' <summary>What a reset clears: the control register and the written FPGA and I2C registers.</summary>
    Public Sub Reset()
        FX3Control = 0
        FPGARegisters.Clear()
        I2CRegisters.Clear()
    End Sub

    ' Line period in 1/256 of 10 ns.
    Private Function LinePeriod() As Long
        If FrameRate = 0 OrElse TotalLines = 0 Then Return 0
        Return CLng(256 * 100000000.0 / (FrameRate * TotalLines))
    End Function

    Private Function ReadFX3(ByVal Register As Byte, ByRef Value As Byte) As Boolean
        Dim rate As Integer = CInt(FrameRate * 100)
        Dim values() As Integer = {FX3Major, FX3Minor, FlashType, VideoProcessor, FX3Control, Width >> 8, Width, Height >> 8, Height, rate >> 8, rate, If(Width > 0, 1, 0), EDIDVersion}
        If Register >= values.Length Then Return False
        Value = CByte(values(Register) And &HFF)
        Return True
    End Function

    Private Function ReadFPGA(ByVal Control As Byte, ByVal Register As Byte) As Byte
        If Control = 3 Then
            Select Case Register
                Case 1 : Return CByte((LinePeriod() >> 8) And &HFF)
                Case 2 : Return CByte((LinePeriod() >> 16) And &HFF)
                Case &H10 : Return CByte(LinePeriod() And &HFF)
                Case 3 : Return &HAB
                Case 4 : Return 1
            End Select
        End If
        Dim value As Byte = 0
        FPGARegisters.TryGetValue(Control * 256 + Register, value)
        Return value
    End Function

    Private Function ReadI2C(ByVal Address As Byte, ByVal Register As Byte) As Byte
        If Address = &H80 Then
            Select Case Register
                Case 7 : Return CByte(If(Width > 0, &HA0, 0) Or ((Width >> 8) And &H1F))
                Case 8 : Return CByte(Width And &HFF)
                Case 9 : Return CByte((Height >> 8) And &H1F)
                Case 10 : Return CByte(Height And &HFF)
                Case 38 : Return CByte(((TotalLines * 2) >> 8) And &H3F)
                Case 39 : Return CByte((TotalLines * 2) And &HFF)
            End Select
        End If
        Dim value As Byte = 0
        I2CRegisters.TryGetValue(Address * 256 + Register, value)
        Return value
    End Function

    ''' <summary>
    ''' The unit's answer to one command, in the layout HIDCommand describes.
    ''' </summary>
    Public Function Answer(ByVal Command() As Byte) As Byte()
        Dim code As Byte = Command(0)
        Dim count As Integer = Command(1)
        Dim p() As Byte = New Byte(Math.Max(count, 0) - 1) {}
        Array.Copy(Command, 2, p, 0, Math.Min(count, Command.Length - 2))
        Dim data As New List(Of Byte)
        Dim status As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_ACK
        ' Parameter bytes each command takes: exactly, or at least for the writes of data.
        Dim exact() As Integer = {0, 1, 2, 2, 3, 5, 0, 1, 3, 0}
        Dim least() As Integer = {0, 1, 2, 2, 3, 5, 5, 1, 3, 3}
        Dim flashAddress As Long = 0
        If code >= exact.Length OrElse code = 0 Then
            status = HIDCommand.ErrorCode.HID_BAD_COMMAND
        ElseIf count > Command.Length - 2 OrElse count < least(code) OrElse (exact(code) > 0 AndAlso count <> exact(code)) Then
            status = HIDCommand.ErrorCode.HID_BAD_PRIM_LEN
        Else
            If code = HIDCommand.CMD_READ_SPI OrElse code = HIDCommand.CMD_WRITE_SPI Then
                flashAddress = (CLng(p(0)) << 24) Or (CLng(p(1)) << 16) Or (CLng(p(2)) << 8) Or p(3)
            End If
            Select Case code
                Case HIDCommand.CMD_GET_FX3_REGISTER
                    Dim value As Byte
                    If ReadFX3(p(0), value) Then data.Add(value) Else status = HIDCommand.ErrorCode.TARGET_REG_ACCESS_NOT_SUPPORTED
                Case HIDCommand.CMD_SET_FX3_REGISTER
                    If p(0) = 4 Then
                        FX3Control = p(1)
                    ElseIf p(0) = &HFF AndAlso p(1) = 1 Then
                        Reset()
                    Else
                        status = HIDCommand.ErrorCode.TARGET_REG_ACCESS_NOT_SUPPORTED
                    End If
                Case HIDCommand.CMD_GET_I2C_REGISTER, HIDCommand.CMD_SET_I2C_REGISTER
                    If Array.IndexOf(I2CAddresses, p(0)) < 0 Then
                        status = HIDCommand.ErrorCode.TARGET_I2C_COM_FAILED
                    ElseIf code = HIDCommand.CMD_GET_I2C_REGISTER Then
                        data.Add(ReadI2C(p(0), p(1)))
                    Else
                        I2CRegisters(p(0) * 256 + p(1)) = p(2)
                    End If
                Case HIDCommand.CMD_READ_SPI
                    If p(4) = 0 OrElse p(4) > HIDCommand.MAX_SPI_READ Then
                        status = HIDCommand.ErrorCode.REQST_BAD_DATA_LEN
                    ElseIf flashAddress + p(4) > Flash.Length Then
                        status = HIDCommand.ErrorCode.HID_BAD_ADDRESS
                    Else
                        For i As Integer = 0 To p(4) - 1
                            data.Add(Flash(CInt(flashAddress) + i))
                        Next
                    End If
                Case HIDCommand.CMD_WRITE_SPI
                    If count - 4 > HIDCommand.MAX_SPI_WRITE Then
                        status = HIDCommand.ErrorCode.REQST_BAD_DATA_LEN
                    ElseIf flashAddress + count - 4 > Flash.Length Then
                        status = HIDCommand.ErrorCode.HID_BAD_ADDRESS
                    Else
                        ' Programming can only clear bits: an erase sets them again.
                        For i As Integer = 4 To count - 1
                            Flash(CInt(flashAddress) + i - 4) = Flash(CInt(flashAddress) + i - 4) And p(i)
                        Next
                    End If
                Case HIDCommand.CMD_ERASE_SPI_SECTOR
                    If (p(0) + 1) * HIDCommand.SPI_SECTOR_SIZE > Flash.Length Then
                        status = HIDCommand.ErrorCode.HID_BAD_ADDRESS
                    Else
                        For i As Integer = p(0) * HIDCommand.SPI_SECTOR_SIZE To (p(0) + 1) * HIDCommand.SPI_SECTOR_SIZE - 1
                            Flash(i) = &HFF
                        Next
                    End If
                Case HIDCommand.CMD_READ_FPGA, HIDCommand.CMD_WRITE_FPGA
                    If Not VideoProcessorLoaded Then
                        status = HIDCommand.ErrorCode.FPGA_NOT_READY
                    ElseIf code = HIDCommand.CMD_WRITE_FPGA Then
                        For i As Integer = 2 To count - 1
                            FPGARegisters(p(0) * 256 + p(1) + i - 2) = p(i)
                        Next
                    ElseIf p(2) = 0 OrElse p(2) > HIDCommand.MAX_SPI_READ Then
                        status = HIDCommand.ErrorCode.REQST_BAD_DATA_LEN
                    Else
                        For i As Integer = 0 To p(2) - 1
                            data.Add(ReadFPGA(p(0), CByte((p(1) + i) And &HFF)))
                        Next
                    End If
            End Select
        End If
        Dim result(HIDCommand.MAX_COMMAND_LENGTH - 1) As Byte
        result(0) = code
        result(1) = status
        result(2) = CByte(data.Count)
        data.CopyTo(result, 3)
        Return result
    End Function

End Class
