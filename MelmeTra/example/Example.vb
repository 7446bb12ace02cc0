' What a caller of MelmeTra writes: list the units, read one, set its pattern, program its EDID,
' reset it, and load firmware into a unit that waits in its bootloader.
Module Example

    ''' <summary>
    ''' Every later call runs in this order on the first listed unit, then on a second instance for
    ''' units in their bootloader.
    ''' </summary>
    Sub Main()
        Dim paths() As String = SYRILIADVI_2_USB3.ListSYRILIADevice()
        Console.WriteLine("Units: {0}, present: {1}, not working: {2}", SYRILIADVI_2_USB3.GetNumberOfSYRILIADevice(), SYRILIADVI_2_USB3.IsSyriliaPresent(), SYRILIADVI_2_USB3.IsSyriliaPresentInNonWorkingDevice())
        ' Without any listed unit the run ends here, before paths(0) is read.
        If paths Is Nothing Then Return

        Dim unit As New SYRILIADVI_2_USB3
        ' The handler is attached before Connect, so any report raised while connecting already
        ' reaches the console.
        AddHandler unit.OnSYRILIAActionReport, Sub(sender, text) Console.WriteLine("  " & text)
        Console.WriteLine("Connect {0}: {1}", paths(0), unit.Connect(paths(0)))
        Dim version As SYRILIADVI_2_USB3.version
        unit.GetUSB3ControllerVersion(version)
        Console.WriteLine("USB controller {0}.{1}, video processor loaded: {2}", version.Major, version.Minor, unit.IsVideoProcessorLoaded())
        Dim input As HIDCommand.VideoFormat
        Dim rate As UInt16
        unit.GetVideoInputI2C(input)
        ' The frame rate call takes the format just read, so GetVideoInputI2C has to run first.
        unit.GetFrameRateSPI(input, rate)
        Console.WriteLine("Input {0}x{1}, {2} lines, locked {3}, {4} fps", input.ActivesPixel, input.ActiveLinesF0, input.TotalLine, input.Locked, rate)

        Dim edid As String = Path.Combine(Path.GetTempPath(), "example-edid.bin")
        ' An upper bound of 255 gives a 256-byte block, the size of the EDID location.
        Dim block(255) As Byte
        ' Bytes 0 to 7 form the fixed EDID header 00 FF FF FF FF FF FF 00, and the rest of the
        ' block stays zero.
        block(1) = &HFF : block(2) = &HFF : block(3) = &HFF : block(4) = &HFF : block(5) = &HFF : block(6) = &HFF
        File.WriteAllBytes(edid, block)
        Dim location As HIDCommand.SPIEPROMLocation = unit.GetDeviceSPILocation(HIDCommand.SPILocationDesc.EDID)
        ' The arguments are evaluated left to right: programming, then saving the location, then
        ' verifying it against the same file.
        Console.WriteLine("EDID programmed: {0}, saved: {1}, verified: {2}", unit.UploadEdidToEEPROM(edid), unit.SPILocationSaveAs(location, edid & ".saved"),
                          unit.SPILocationVerifyFromFile(location, New System.Windows.Forms.ProgressBar, edid))
        Dim register As Byte
        ' The value is written to register 0 and then read back, so the printed value shows
        ' whether the write took.
        unit.SetFPGARegister(0, 0, &H21)
        unit.GetFPGARegister(0, 0, register)
        Console.WriteLine("FPGA register 0: {0:X2}, reset: {1}", register, unit.ResetDevice())
        ' The unit is shut down before a SYRILIAInfo is created on the same path.
        unit.Shutdown()

        Dim info As New SYRILIAInfo(paths(0))
        ' Both handlers are attached before the Refresh calls, so the change events those calls
        ' raise are printed.
        AddHandler info.OnVersionInfoChanged, Sub(sender) Console.WriteLine("Versions: {0}, {1}, EDID {2}", info.USB3ControllerVersionString, info.VideoProcessorVersionString, info.EDIDVersionString)
        AddHandler info.OnVideoInfoChanged, Sub(sender) Console.WriteLine("Video: {0}x{1} at {2} fps", info.VideoFormatDetected.Width, info.VideoFormatDetected.Height, info.VideoFormatDetected.FrameRate)
        info.PatternEnabled = True
        info.RefreshConfigInfo()
        info.RefreshVersionInfo()
        info.RefreshVideoInfo()
        info.Terminate()

        Dim boot As SYRILIADVI_2_USB3 = New SYRILIADVI_2_USB3
        AddHandler boot.OnSYRILIAActionReport, Sub(sender, text) Console.WriteLine("  " & text)
        ' The list is asked for twice, once for the count and once for entry 0.
        If boot.GetDeviceInBootmodeList.Count > 0 Then
            Dim firmware As String = Path.Combine(Path.GetTempPath(), "example-firmware.img")
            File.WriteAllBytes(firmware, New Byte() {&H43, &H59, 0, 0})
            Console.WriteLine("Firmware loaded: {0}", boot.DowloadFx3FirmwareToRAM(boot.GetDeviceInBootmodeList(0), firmware))
        End If
        Console.WriteLine("Units now: {0}", SYRILIADVI_2_USB3.GetNumberOfSYRILIADevice())
    End Sub

End Module
