' MelmeTra on the simulated units of the VBLibraries.Utils stand-in. The tests share the units
' file that SYRILIA_UNITS names, so they run one at a time.
Imports Loc = VBLibraries.Utils.HIDCommand.SPILocationDesc
Imports EC = VBLibraries.Utils.HIDCommand.ErrorCode
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MelmeTraTests
    ''' <summary>
    ''' The units file and every temporary image sit in this one folder under the temp directory.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "melmetra-tests")
    ''' <summary>
    ''' SECTOR is 64 KiB. BAD is what comes back both for rejected answers and for commands the
    ''' builder refuses.
    ''' </summary>
    Private Const SECTOR As Integer = 65536, BAD As EC = EC.HID_NO_RESPONSE_OR_INVALID

    ' One running M25P80 unit per spec: "serial key=value..." overrides the defaults.
    Private Shared Sub Units(ParamArray specs() As String)
        ' An unset variable reads as Nothing, which VB compares equal to "", so both unset and
        ' empty DISPLAY get ":99" before any control is made.
        If Environment.GetEnvironmentVariable("DISPLAY") = "" Then Environment.SetEnvironmentVariable("DISPLAY", ":99")
        Directory.CreateDirectory(Folder)
        Dim file = Path.Combine(Folder, "units.txt")
        ' Each spec is appended after "serial=", so "LAY flash=M25P40" gives serial LAY followed
        ' by a flash key that overrides the default. Units() with no specs writes an empty file,
        ' which drops every unit.
        IO.File.WriteAllLines(file, specs.Select(Function(s) "unit pid=0004 mode=running input=1920x1080@60 fx3=1.8 fpga=2.3 edid=4 flash=M25P80 working=yes serial=" & s))
        Environment.SetEnvironmentVariable("SYRILIA_UNITS", file)
    End Sub

    Private Shared Function Sim(serial As String) As SimulatedUnit
        ' Find gives Nothing for an unknown serial, so callers such as Open fail with a null
        ' reference there.
        Return SimulatedUnit.All().Find(Function(u) u.Serial = serial)
    End Function

    Private Shared Function Open(serial As String) As SYRILIADVI_2_USB3
        Dim d As New SYRILIADVI_2_USB3
        Assert.True(d.Connect(Sim(serial).HidPath))
        Return d
    End Function

    Private Shared Sub Ack(code As EC)
        Assert.Equal(EC.HID_ACK, code)
    End Sub

    Private Shared Sub Done(d As SYRILIADVI_2_USB3)
        ' Shutdown comes before Dispose. After both, commands report HID_PC_EXCEPTION, as the
        ' connect test checks.
        d.Shutdown()
        d.Dispose()
    End Sub

    Private Shared Function TempFile(name As String, data() As Byte) As String
        IO.File.WriteAllBytes(Path.Combine(Folder, name), data)
        Return Path.Combine(Folder, name)
    End Function

    ' ASCII bytes, which no text decoding of the file can trip on.
    Private Shared Function Image(length As Integer) As Byte()
        ' Every byte is (i*7+3) mod 128, so it stays in 0..127. For example, i=0 gives 3, i=1
        ' gives 10 and i=18 gives 129 mod 128 = 1. The same length always gives the same bytes, so
        ' asserts can rebuild the expected image.
        Return Enumerable.Range(0, length).Select(Function(i) CByte((i * 7 + 3) Mod 128)).ToArray()
    End Function

    Private Shared Function Flash(serial As String, address As ULong, length As Integer) As Byte()
        ' Reads the simulated chip straight, bypassing the device commands, so what was really
        ' stored is checked.
        Return Sim(serial).Flash.Skip(CInt(address)).Take(length).ToArray()
    End Function

    ''' <summary>
    ''' Keeps the message loop running in 20 ms steps until done holds or the time runs out. The
    ''' result is one last check of done, so a condition met at the deadline still counts, and
    ''' Function() False makes it a plain wait.
    ''' </summary>
    Private Shared Function Pump(done As Func(Of Boolean), Optional seconds As Double = 3) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until done() OrElse Date.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return done()
    End Function

    <Fact>
    Public Sub EveryCommandKindReachesTheUnitAndComesBackParsed()
        Units("CMD")
        Dim d = Open("CMD"), value As Byte, data() As Byte = Nothing
        ' The default unit's FX3 register 1 reads 8.
        Ack(d.GetFX3Register(1, value)) : Assert.Equal(8, value)
        Ack(d.SetFX3Register(4, 2)) : Assert.Equal(2, Sim("CMD").FX3Control)
        Ack(d.SetFX3I2CRegister(&H98, 5, &H42))
        Ack(d.GetFX3I2CRegister(&H98, 5, value)) : Assert.Equal(&H42, value)
        ' Three bytes go to &H12345 and five are read from &H12344, so one untouched byte on each
        ' side shows erased flash reads FF and the write landed at the exact address.
        Ack(d.WriteSPIEEPROM(&H12345, {1, 2, 3}))
        Ack(d.ReadSPIEEPROM(&H12344, 5, data)) : Assert.Equal("FF-01-02-03-FF", BitConverter.ToString(data))
        ' Sector 1 spans &H10000 to &H1FFFF and holds &H12345, so after erasing it the three
        ' written bytes read FF again.
        Ack(d.EraseSPISector(1))
        Ack(d.ReadSPIEEPROM(&H12345, 3, data)) : Assert.Equal("FF-FF-FF", BitConverter.ToString(data))
        Ack(d.SetFPGARegister(1, 2, &H5A))
        Ack(d.GetFPGARegister(1, 2, value)) : Assert.Equal(&H5A, value)
        Done(d)
    End Sub

    <Theory>
    <InlineData("-", BAD, "")>
    <InlineData("01 00", BAD, "")>
    <InlineData("02 00 00", BAD, "")>
    <InlineData("01 0D 00", BAD, "")>
    <InlineData("01 00 02 07", BAD, "")>
    <InlineData("01 0C 00", EC.FPGA_NOT_READY, "")>
    <InlineData("01 00 01 07 09", EC.HID_ACK, "07")>
    Public Sub ParseDeviceAnswerTakesOnlyWellFormedAnswersToTheLastCommand(answer As String, expected As EC, params As String)
        ' Answers are checked against the last command built, so a command is built first.
        Dim builder As New HIDCommand, data() As Byte = Nothing
        builder.BuildGetFX3Register(0)
        ' "-" stands for no answer at all (Nothing). Other strings are hex bytes.
        Dim bytes = If(answer = "-", Nothing, answer.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Convert.ToByte(x, 16)).ToArray())
        ' 0C maps to FPGA_NOT_READY while 0D maps to nothing and is rejected. A third byte of 01
        ' takes the one byte 07 and drops the trailing 09, while 02 with only one byte left is
        ' rejected.
        Assert.Equal(expected, builder.ParseDeviceAnswer(bytes, data))
        ' Rejected answers still leave data as an empty array, not Nothing, since
        ' BitConverter.ToString gives "" here.
        Assert.Equal(params, BitConverter.ToString(data))
    End Sub

    <Fact>
    Public Sub UnitStatusCodesComeBackAsTheirErrorCodes()
        Units("ERR")
        Dim d = Open("ERR"), value As Byte = &H55, data() As Byte = Nothing
        ' Failed reads leave the output untouched: value keeps &H55.
        Assert.Equal(EC.TARGET_REG_ACCESS_NOT_SUPPORTED, d.GetFX3Register(13, value)) : Assert.Equal(&H55, value)
        Assert.Equal(EC.TARGET_REG_ACCESS_NOT_SUPPORTED, d.SetFX3Register(0, 1))
        Assert.Equal(EC.TARGET_I2C_COM_FAILED, d.GetFX3I2CRegister(&H10, 0, value))
        Assert.Equal(EC.TARGET_I2C_COM_FAILED, d.SetFX3I2CRegister(&H10, 0, 1))
        ' The M25P80 has 16 sectors (1 MiB). Eight bytes from 4 short of the end cross it, 16 *
        ' SECTOR is the first address past it, and sector 16 does not exist.
        Assert.Equal(EC.HID_BAD_ADDRESS, d.ReadSPIEEPROM(16 * SECTOR - 4, 8, data))
        Assert.Equal(EC.HID_BAD_ADDRESS, d.WriteSPIEEPROM(16 * SECTOR, {0}))
        Assert.Equal(EC.HID_BAD_ADDRESS, d.EraseSPISector(16))
        ' Commands the builder refuses never leave the PC.
        Assert.Equal(BAD, d.ReadSPIEEPROM(0, 60, data))
        Assert.Equal(BAD, d.WriteSPIEEPROM(0, New Byte(56) {}))
        Done(d)
    End Sub

    <Theory>
    <InlineData("M25P40", 8)>
    <InlineData("M25P80", 16)>
    Public Sub FlashLayoutsFitTheirChipWithoutOverlap(chip As String, sectors As Integer)
        Units("LAY flash=" & chip)
        ' Locations are fetched in the order FX3, FPGA, EDID, and the asserts need that order.
        Dim d = Open("LAY"), kinds = {Loc.FX3, Loc.FPGA, Loc.EDID}
        Dim l = kinds.Select(Function(k) d.GetDeviceSPILocation(k)).ToList()
        For i = 0 To 2
            Assert.Equal(kinds(i), l(i).Dextination)
            ' Each location starts after the one before it ends and stays within the chip's
            ' sectors, 8 for M25P40 and 16 for M25P80.
            Assert.InRange(l(i).LastSector, If(i = 0, 0, l(i - 1).LastSector + 1), sectors - 1)
            Assert.InRange(l(i).FirstSector, If(i = 0, 0, l(i - 1).LastSector + 1), l(i).LastSector)
            ' The active address is the first sector times 65536: sector 3 gives 196608.
            Assert.Equal(CULng(l(i).FirstSector) * SECTOR, l(i).FirstAddressActive)
            ' The size is never zero and fits in the sectors the location spans.
            Assert.InRange(l(i).Size, 1UL, CULng(l(i).LastSector - l(i).FirstSector + 1) * SECTOR)
        Next
        Assert.Equal(256UL, l(2).Size)
        Done(d)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(3)>
    Public Sub ListingFindsTheRunningUnitsOnly(running As Integer)
        ' For running = 3 the specs are LST1..LST3, written before a bootloader unit and a running
        ' but non-working one.
        Dim specs = Enumerable.Range(1, running).Select(Function(i) "LST" & i).ToList()
        Units(specs.Concat({"LSTBOOT mode=bootloader", "LSTBROKEN working=no"}).ToArray())
        Dim paths = SYRILIADVI_2_USB3.ListSYRILIADevice()
        Assert.Equal(running, SYRILIADVI_2_USB3.GetNumberOfSYRILIADevice())
        ' With no unit to list the result is Nothing, not an empty list. Otherwise paths come in
        ' units-file order, and the count leaves out both the bootloader and the non-working unit.
        If running = 0 Then Assert.Null(paths) Else Assert.Equal(specs.Select(Function(s) Sim(s).HidPath), paths)
        Assert.All(specs, Sub(s) Assert.True(SYRILIADVI_2_USB3.IsDevicePresent(Sim(s).HidPath)))
        Assert.False(SYRILIADVI_2_USB3.IsDevicePresent(Sim("LSTBOOT").HidPath))
    End Sub

    <Fact>
    Public Sub ConnectStartupCloseAndShutdownRaiseTheirEvents()
        Units("CON1", "CON2")
        Dim d As New SYRILIADVI_2_USB3, events As New List(Of String), value As Byte
        AddHandler d.OnDeviceConnected, Sub(s, p) events.Add("+" & p)
        AddHandler d.OnDeviceDisconnected, Sub(s, p) events.Add("-" & p)
        Dim p1 = Sim("CON1").HidPath, p2 = Sim("CON2").HidPath
        Assert.True(d.Connect(p2))
        d.CloseConnection()
        ' Failing to connect to an absent path raises no event, as the final event list shows.
        Assert.False(d.Connect("\\?\hid#vid_2997&pid_0004#absent"))
        ' Startup takes no path and connects to CON1, the first unit listed, as the "+" event for
        ' p1 shows.
        Assert.True(d.Startup())
        Ack(d.GetFX3Register(0, value))
        Done(d)
        Assert.Equal({"+" & p2, "-" & p2, "+" & p1, "-" & p1}, events)
        ' After Shutdown and Dispose a command returns an error code instead of throwing.
        Assert.Equal(EC.HID_PC_EXCEPTION, d.GetFX3Register(0, value))
    End Sub

    <Theory>
    <InlineData("2.3", "2.3", True)>
    <InlineData("none", "0.0", False)>
    Public Sub VersionsAndVideoProcessorState(fpga As String, version As String, loaded As Boolean)
        Units("VER fx3=1.9 edid=7 fpga=" & fpga)
        Dim d = Open("VER"), v As SYRILIADVI_2_USB3.version, edid As Byte, ok As Boolean
        Ack(d.GetUSB3ControllerVersion(v)) : Assert.Equal("1.9", v.Major & "." & v.Minor)
        ' Without a loaded video processor its version reads 0.0, yet the call still acknowledges.
        Ack(d.GetVideoProcessorVersion(v)) : Assert.Equal(version, v.Major & "." & v.Minor)
        Ack(d.GetEDIDVersion(edid)) : Assert.Equal(7, edid)
        ' Without a processor IsVideoProcessorOK reports FPGA_NOT_READY and also sets ok to False.
        Assert.Equal(If(loaded, EC.HID_ACK, EC.FPGA_NOT_READY), d.IsVideoProcessorOK(ok)) : Assert.Equal(loaded, ok)
        Assert.Equal(loaded, d.IsVideoProcessorLoaded())
        Done(d)
    End Sub

    <Theory>
    <InlineData("1280x720@59.94", "1280x720 locked 1", 5994)>
    <InlineData("none", "0x0 locked 0", 0)>
    Public Sub VideoInputThroughTheUSBController(input As String, expected As String, rate As Integer)
        Units("VFX input=" & input)
        Dim d = Open("VFX"), f As HIDCommand.VideoFormat, r As UInt16
        Ack(d.GetVideoInputFX3(f))
        Assert.Equal(expected, String.Format("{0}x{1} locked {2}", f.ActivesPixel, f.ActiveLinesF0, f.Locked))
        ' The rate comes in hundredths of a hertz, so 59.94 reads 5994. With no input it is 0 but
        ' the call still returns True.
        Assert.True(d.GetFrameRateFX3(r)) : Assert.Equal(rate, CInt(r))
        Done(d)
    End Sub

    <Theory>
    <InlineData("1920x1080@60", "1920x1080 of 1125 locked 1", 60)>
    <InlineData("none", "0x0 of 0 locked 0", 0)>
    Public Sub VideoInputThroughI2CAndFrameRateFromTheLinePeriod(input As String, expected As String, rate As Integer)
        Units("VI2C input=" & input)
        Dim d = Open("VI2C"), f As HIDCommand.VideoFormat, r As UInt16, precise As Double
        Ack(d.GetVideoInputI2C(f))
        Assert.Equal(expected, String.Format("{0}x{1} of {2} locked {3}", f.ActivesPixel, f.ActiveLinesF0, f.TotalLine, f.Locked))
        ' Unlike the FX3 path, these return False with no input. The precise form then gives -1,
        ' and 60.00 otherwise, compared to two decimals.
        Assert.Equal(rate > 0, d.GetFrameRateSPI(f, r)) : Assert.Equal(rate, CInt(r))
        Assert.Equal(rate > 0, d.GetFrameRateSPIPrecise(f, precise)) : Assert.Equal(If(rate > 0, rate, -1), precise, 2)
        Done(d)
    End Sub

    <Theory>
    <InlineData(Loc.EDID, 256, "Unit A", "EDID")>
    <InlineData(Loc.FX3, 1000, "", "USB Controller")>
    <InlineData(Loc.FPGA, 300, "Unit C", "video processor")>
    Public Sub UploadsEraseThenProgramAndReport(kind As Loc, length As Integer, name As String, label As String)
        ' Each kind gets its own unit serial, so flash contents never mix between cases.
        Dim serial = "UP" & kind
        Units(serial & " flash=M25P40")
        Dim d = Open(serial), reports As New List(Of String), progress As New List(Of Byte)
        AddHandler d.OnSYRILIAActionReport, Sub(s, text) reports.Add(text)
        AddHandler d.OnTaskProgression, Sub(s, percent) progress.Add(percent)
        Dim first = d.GetDeviceSPILocation(kind).FirstAddressActive, file = TempFile(serial, Image(length))
        ' Old content past the image in the location's first sector, and in its second sector.
        d.WriteSPIEEPROM(first + 60000UL, {0})
        d.WriteSPIEEPROM(first + SECTOR, {0})
        Select Case kind
            Case Loc.EDID : Assert.True(d.UploadEdidToEEPROM(file, name))
            Case Loc.FX3 : Assert.True(d.UploadUSBControllerFirmwareToEEPROM(file, name))
            Case Else : Assert.True(d.UploadVideoProcessorToEEPROM(file, name))
        End Select
        ' who is the name then the label, or the label alone when the name is empty: "Unit A
        ' EDID", "USB Controller".
        Dim who = If(name = "", "", name & " ") & label
        ' Exactly three reports, in this order, and nothing else.
        Assert.Equal({"Erasing " & who & "...", "Programming " & who & "...", who & " Programmed!"}, reports)
        Assert.Equal(100, progress.Last())
        ' The video processor image starts 256 bytes into its location, the others right at its
        ' start.
        Assert.Equal(Image(length), Flash(serial, first + If(kind = Loc.FPGA, 256UL, 0UL), length))
        Assert.Equal("FF", Flash(serial, first + 60000UL, 1)(0).ToString("X2"))
        If kind = Loc.FPGA Then
            ' Only the sector the image needs is erased. The header: length, then a checksum.
            Assert.Equal("2C-01-00-00-D3", BitConverter.ToString(Flash(serial, first, 5)))
            ' 256 + 300 bytes fit in one sector, so the second sector keeps its marker.
            Assert.Equal(0, Flash(serial, first + SECTOR, 1)(0))
            Assert.False(d.IsVideoProcessorLoaded())
        End If
        Done(d)
    End Sub

    ' The header pushes an image that nearly fills a sector into the next one, which is erased too.
    <Fact>
    Public Sub VideoProcessorUploadErasesWhereItsHeaderPushesTheImage()
        Units("UPH flash=M25P40")
        Dim d = Open("UPH"), first = d.GetDeviceSPILocation(Loc.FPGA).FirstAddressActive
        d.WriteSPIEEPROM(first + SECTOR, {0})
        ' 65436 image bytes after the 256-byte header end 156 bytes into the second sector.
        Assert.True(d.UploadVideoProcessorToEEPROM(TempFile("uph", Image(SECTOR - 100))))
        ' The byte at first + SECTOR is image index 65280, and (65280*7+3) mod 128 = 3. Reading 3
        ' there instead of the 0 marker shows the second sector was erased.
        Assert.Equal(Image(SECTOR - 100), Flash("UPH", first + 256UL, SECTOR - 100))
        Done(d)
    End Sub

    <Fact>
    Public Sub ProgramSaveAndVerifyALocation()
        Units("SAV")
        ' other differs from the programmed image only at index 200, which holds (200*7+3) mod 128
        ' = 123 and becomes 0 below.
        Dim d = Open("SAV"), progress As New List(Of Byte), bar As New ProgressBar, other = Image(256)
        AddHandler d.OnTaskProgression, Sub(s, percent) progress.Add(percent)
        Dim location = d.GetDeviceSPILocation(Loc.EDID), file = TempFile("sav", Image(256)), saved = Path.Combine(Folder, "saved")
        Assert.True(d.SPILocationProgramFromFile(Loc.EDID, file))
        Assert.True(d.SPILocationSaveAs(location, saved)) : Assert.Equal(100, progress.Last())
        ' The saved file holds exactly the 256-byte EDID size, not the whole sector.
        Assert.Equal(Image(256), IO.File.ReadAllBytes(saved))
        Assert.True(d.SPILocationVerifyFromFile(location, bar, file)) : Assert.Equal(100, bar.Value)
        other(200) = 0
        ' A single differing byte is enough for verify to fail.
        Assert.False(d.SPILocationVerifyFromFile(location, bar, TempFile("other", other)))
        Done(d)
    End Sub

    <Fact>
    Public Sub FlashJobsRefuseWhatCannotBeDone()
        Units("REF")
        Dim d = Open("REF"), bar As New ProgressBar, location = d.GetDeviceSPILocation(Loc.EDID)
        Dim missing = Path.Combine(Folder, "missing"), big = TempFile("big", Image(257))
        Assert.False(d.SPILocationProgramFromFile(Loc.EDID, missing))
        ' A 257-byte file is one byte more than the 256-byte EDID location and is refused.
        Assert.False(d.SPILocationProgramFromFile(Loc.EDID, big))
        ' Opening the file again would throw if the refused program step still held it.
        IO.File.Open(big, FileMode.Open).Close()
        ' The EDID sector is still all FF, so both refusals happen before any erase.
        Assert.True(Flash("REF", location.FirstAddressActive, SECTOR).All(Function(b) b = &HFF))
        Assert.False(d.SPILocationVerifyFromFile(location, bar, missing))
        Assert.False(d.SPILocationVerifyFromFile(location, bar, big))
        Assert.False(d.SPILocationSaveAs(Nothing, missing))
        d.CloseConnection()
        ' Once the connection is closed, location lookup gives Nothing and uploads fail.
        Assert.Null(d.GetDeviceSPILocation(Loc.EDID))
        Assert.False(d.UploadEdidToEEPROM(TempFile("edid", Image(256))))
        Done(d)
    End Sub

    ' An image is any bytes: here a 4-byte UTF-8 sequence starts its second chunk.
    <Fact>
    Public Sub ProgramAndVerifyTakeAnyBytes()
        Units("BIN")
        Dim d = Open("BIN"), data = Image(256)
        ' A UTF-8 decoder would fold these four bytes into one character, so matching program and
        ' verify show the bytes pass through as raw data.
        Array.Copy(New Byte() {&HF0, &H9F, &H98, &H80}, 0, data, 56, 4)
        Dim file = TempFile("bin", data)
        Assert.True(d.SPILocationProgramFromFile(Loc.EDID, file))
        Assert.True(d.SPILocationVerifyFromFile(d.GetDeviceSPILocation(Loc.EDID), New ProgressBar, file))
        Done(d)
    End Sub

    ' The video processor image follows a 256-byte header, so an image the size of the location
    ' does not fit: it must be refused, not spill into the EDID sector after it.
    <Fact>
    Public Sub VideoProcessorImageMayNotSpillIntoTheEDID()
        Units("BIG flash=M25P40")
        Dim d = Open("BIG"), size = CInt(d.GetDeviceSPILocation(Loc.FPGA).Size), edid = d.GetDeviceSPILocation(Loc.EDID)
        ' New Byte(size - 1) is size zeros, exactly the location's size, to which the upload adds
        ' its 256-byte header.
        Dim written = d.SPILocationProgramFromFile(Loc.FPGA, TempFile("fpga", New Byte(size - 1) {}))
        Assert.True(written)
        ' The EDID's first 256 bytes must still read as erased after the upload.
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 256), Flash("BIG", edid.FirstAddressActive, 256))
        Done(d)
    End Sub

    <Fact>
    Public Sub StopFPGADownloadHaltsTheVideoProcessorUntilReset()
        Units("RST")
        Dim d = Open("RST"), value As Byte
        d.SetFPGARegister(0, 5, &H33)
        ' FX3 register 4 is set to 6 first, so the effect of stopping shows as a change.
        d.SetFX3Register(4, 6)
        Ack(d.StopFPGADownload())
        ' Stopping sets the low bit: 6 becomes 7.
        Ack(d.GetFX3Register(4, value)) : Assert.Equal(7, value)
        Assert.False(d.IsVideoProcessorLoaded())
        Assert.Equal(EC.FPGA_NOT_READY, d.GetFPGARegister(0, 5, value))
        Assert.Equal(EC.FPGA_NOT_READY, d.SetFPGARegister(0, 5, 1))
        Assert.True(d.ResetDevice())
        Assert.True(d.IsVideoProcessorLoaded())
        ' Reset reloads the processor and its registers start over: the &H33 written earlier reads
        ' 0.
        Ack(d.GetFPGARegister(0, 5, value)) : Assert.Equal(0, value)
        Done(d)
    End Sub

    <Fact>
    Public Sub BootloaderUnitTakesFirmwareIntoRAM()
        Units("BOOT mode=bootloader")
        Dim d As New SYRILIADVI_2_USB3, reports As New List(Of String), firmware = TempFile("fw.img", {&H43, &H59, 1, 2})
        AddHandler d.OnSYRILIAActionReport, Sub(s, text) reports.Add(text)
        ' Only bootloader units are listed here: the unit counts as one, and running units never
        ' appear.
        Dim list = d.GetDeviceInBootmodeList
        Assert.Equal(1, list.Count)
        Dim device = list(0)
        Assert.False(d.DowloadFx3FirmwareToRAM(Nothing, firmware))
        Assert.False(d.DowloadFx3FirmwareToRAM(device, Path.Combine(Folder, "missing.img")))
        ' A missing file is named in the last report.
        Assert.Equal("Firmware Download Error = FILE_NOT_FOUND", reports.Last())
        Assert.True(d.DowloadFx3FirmwareToRAM(device, firmware))
        Assert.Equal("43-59-01-02", BitConverter.ToString(Sim("BOOT").RamImage))
        ' A successful download removes the device from the same list object, and the unit then
        ' counts as running.
        Assert.Equal(0, list.Count)
        Assert.Equal(1, SYRILIADVI_2_USB3.GetNumberOfSYRILIADevice())
        ' The device taken earlier cannot take firmware a second time.
        Assert.False(d.DowloadFx3FirmwareToRAM(device, firmware))
        Assert.Equal("Please reset your device to download firmware", reports.Last())
        d.Dispose()
    End Sub

    ' A timer fills in and confirms the OpenFileDialog the method shows.
    <Fact>
    Public Sub UserImageGoesIntoTheSPIFlashOfABootloaderUnit()
        Units("USR mode=bootloader flash=M25P40")
        Dim d As New SYRILIADVI_2_USB3, reports As New List(Of String), file = TempFile("user.img", Image(100)), timer As New Timer With {.Interval = 100}
        AddHandler d.OnSYRILIAActionReport, Sub(s, text) reports.Add(text)
        ' This call comes before the timer starts, so it must return without a dialog to wait on,
        ' and it gives the first report.
        d.DownloadUserImgInSPIEEPROM(Nothing)
        AddHandler timer.Tick, Sub()
                                   ' The dialog is found as the open modal form. Until it appears
                                   ' the tick just returns, and the timer keeps firing.
                                   Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   ' Typing the path into the empty combo box and clicking Open
                                   ' confirms the dialog as a user would.
                                   dialog.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "").Text = file
                                   dialog.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                               End Sub
        timer.Start()
        d.DownloadUserImgInSPIEEPROM(CType(d.GetDeviceInBootmodeList(0), CyUSB.CyFX3Device))
        Assert.Equal({"User Cancelled operation", "Programming of SPI FLASH in Progress...", "Programming of SPI FLASH Succeeded"}, reports)
        ' The user image lands at flash address 0.
        Assert.Equal(Image(100), Flash("USR", 0, 100))
        d.Dispose()
    End Sub

    ' The code's own rule: only product ids 0001 and 0002 (and the old 04B4:00FA id) count.
    <Theory>
    <InlineData("0001", "yes", True, False)>
    <InlineData("0002", "no", True, True)>
    <InlineData("0004", "no", False, False)>
    Public Sub SyriliaPresenceMatchesItsProductIds(pid As String, working As String, present As Boolean, notWorking As Boolean)
        ' 0004, the default in every other test, does not count as a SYRILIA here.
        Units("PNP pid=" & pid & " working=" & working)
        Assert.Equal(present, SYRILIADVI_2_USB3.IsSyriliaPresent())
        Assert.Equal(notWorking, SYRILIADVI_2_USB3.IsSyriliaPresentInNonWorkingDevice())
    End Sub

    <Fact>
    Public Sub InfoFollowsRemovalAndReconnects()
        Units("AUTO")
        ' The info object follows the unit by polling, as the Pump waits below rely on.
        Dim info As New SYRILIAInfo(Sim("AUTO").HidPath), removed, attached As Integer
        AddHandler info.OnDeviceDisconnected, Sub(s, p) removed += 1
        AddHandler info.OnDeviceAttached, Sub(s, p) attached += 1
        Assert.True(info.isConnected)
        Pump(Function() False, 0.5) ' the stand-in polls every 250 ms: let it see the unit first
        ' The attach seen at start-up is discarded, so only the reattach is counted.
        attached = 0
        ' An empty units file unplugs the unit.
        Units()
        Assert.True(Pump(Function() removed > 0))
        Assert.False(info.isConnected)
        info.RefreshVersionInfo()
        Assert.Equal(SYRILIAInfo.DEVICE_NOT_DETECTED, info.USB3ControllerVersionString)
        Units("AUTO")
        Assert.True(Pump(Function() info.isConnected))
        ' Exactly one removal and one reattach are seen.
        Assert.Equal("1 1", removed & " " & attached)
        info.RefreshVersionInfo()
        Assert.Equal("1.8", info.USB3ControllerVersionString)
        info.Terminate() : info.Dispose()
    End Sub

    <Theory>
    <InlineData("2.3", "2.3 (Ok)")>
    <InlineData("none", "0.0 (In Error)")>
    Public Sub RefreshVersionInfoReportsChangesOnce(fpga As String, processor As String)
        Units("INFV fx3=1.7 edid=9 fpga=" & fpga)
        Dim info As New SYRILIAInfo(Sim("INFV").HidPath), changes As Integer
        AddHandler info.OnVersionInfoChanged, Sub(s) changes += 1
        info.RefreshVersionInfo()
        info.RefreshVersionInfo()
        ' The second refresh finds nothing new, so only one change event fires.
        Assert.Equal(1, changes)
        ' The processor string adds "(Ok)" or "(In Error)" after the version.
        Assert.Equal({"1.7", processor, "9"}, {info.USB3ControllerVersionString, info.VideoProcessorVersionString, info.EDIDVersionString})
        info.Terminate() : info.Dispose()
    End Sub

    ' From version 3 on, the video processor's line period is read as well: a 1920-wide input
    ' below 24 Hz is 23.98, whatever the USB controller's rate register holds.
    <Theory>
    <InlineData("2.3", "1280x720@50", "1280x720 50.00 True")>
    <InlineData("3.0", "1920x1080@23.97", "1920x1080 23.98 True")>
    <InlineData("2.3", "none", "0x0 0.00 False")>
    Public Sub RefreshVideoInfoReportsTheInput(fpga As String, input As String, expected As String)
        Units("INFI fpga=" & fpga & " input=" & input)
        Dim info As New SYRILIAInfo(Sim("INFI").HidPath), changes As Integer
        AddHandler info.OnVideoInfoChanged, Sub(s) changes += 1
        ' Version info is read first, so the video refresh knows whether the processor is 3.0 or
        ' 2.3.
        info.RefreshVersionInfo()
        info.RefreshVideoInfo()
        info.RefreshVideoInfo()
        Dim f = info.VideoFormatDetected
        Assert.Equal(1, changes)
        ' The invariant culture keeps the decimal point, so "23.98" does not print as "23,98".
        Assert.Equal(expected, String.Format(Globalization.CultureInfo.InvariantCulture, "{0}x{1} {2:0.00} {3}", f.Width, f.Height, f.FrameRate, f.Locked))
        info.Terminate() : info.Dispose()
    End Sub

    <Theory>
    <InlineData(True, True, True, True, False, &H7)>
    <InlineData(False, False, False, False, True, &H28)>
    Public Sub RefreshConfigInfoWritesThePatternBits(fluid As Boolean, pattern As Boolean, is720 As Boolean, rotating As Boolean, swap As Boolean, expected As Integer)
        Units("INFC")
        Dim info As New SYRILIAInfo(Sim("INFC").HidPath) With {.FluidTechnologyEnabled = fluid, .PatternEnabled = pattern, .PatternIs720P = is720, .PaternRotating = rotating, .PatternColorSwap = swap}
        info.RefreshConfigInfo()
        ' The whole flag set lands in FPGA register 0: all flags on but colour swap gives 7, and
        ' all off but colour swap gives &H28.
        Assert.Equal(expected, CInt(Sim("INFC").FPGARegisters(0)))
        info.Terminate() : info.Dispose()
    End Sub
End Class
