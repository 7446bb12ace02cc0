Imports VBLibraries.Utils

''' <summary>
''' Tests in the "ui" collection are not run in parallel by xUnit, which matters because they share
''' one main window and one units file.
''' </summary>
<Collection("ui")>
Public Class FrmMainTests
    Private Const Unit As String = "serial=SY0001 pid=0004 usb=3 mode=running input=1920x1080@60 fx3=1.8 fpga=2.3 edid=4"

    <Fact> Public Sub DetectsNoneOneOrSeveralUnitsWithTheProductFromThePath()
        Dim main As SolvaTec.FrmMain = Ui.Main()
        ' Each call refreshes the device list on the forms' thread and joins the detection label,
        ' the product label and the Fluid box state with "|", so one assertion checks all three.
        Dim state As Func(Of String) = Function() OnUi(Function()
                                                            main.RefreshDeviceList()
                                                            Return main.lblDeviceDetected.Text & "|" & main.lblProduct.Text & "|" & main.chkTechnologyFluid.Enabled
                                                        End Function)
        SetUnits()
        ' With no units the file holds only a newline, and both labels show the same message.
        Assert.Equal("No SYRILIA Device Detected!|No SYRILIA Device Detected!|False", state())
        SetUnits("serial=SY0002 pid=000b")
        Assert.Equal("Detected!|SDI2USB3|True", state())
        SetUnits("serial=SY0003 pid=0042")
        ' A pid outside the ones the window knows is expected to show as custom firmware.
        Assert.Equal("Detected!|Custom firmware|True", state())
        SetUnits("serial=SY0002 pid=000b", "serial=SY0004 pid=0009")
        Assert.Equal("More than one Device detected!|More than one Device detected!|True", state())
    End Sub

    <Fact> Public Sub ShowsVersionsAndVideoInputFromTheUnitsEvents()
        SetUnits(Unit)
        Dim main As SolvaTec.FrmMain = Ui.Main()
        ' These labels are filled from the unit's events rather than by a refresh, so the test
        ' polls; the actual text is the failure message.
        Assert.True(WaitFor(Function() main.lblVideoInputDetection.Text = "1920x1080@60.00 fps"), main.lblVideoInputDetection.Text)
        Assert.Equal({"1.8", "2.3 (Ok)", "4"}, OnUi(Function() {main.lblFX3Version.Text, main.lblFPGAVersion.Text, main.lblEDIDVersion.Text}))
        SetUnits(Unit.Replace("input=1920x1080@60", "input=none"))
        Assert.True(WaitFor(Function() main.lblVideoInputDetection.Text = "No Video Format Locked"), main.lblVideoInputDetection.Text)
    End Sub

    <Fact> Public Sub EachSettingReachesTheUnitsRegisterAndFluidFollowsItsOwnBox()
        SetUnits(Unit.Replace("SY0001", "SY0005"))
        Dim main As SolvaTec.FrmMain = Ui.Main()
        Dim register As Func(Of Action, Integer) = Function(change)
                                                    OnUi(change)
                                                    Dim value As Byte = 0
                                                    ' Reads register 0 of the first simulated unit;
                                                    ' TryGetValue leaves 0 when nothing has been written
                                                    ' there.
                                                    SimulatedUnit.All()(0).FPGARegisters.TryGetValue(0, value)
                                                    Return value
                                                End Function
        OnUi(Sub() main.RefreshDeviceList())
        ' Expected bits: 0x20 set while Fluid is unchecked, 0x01 pattern enabled, 0x02 720 chosen,
        ' 0x04 rotating, 0x08 colour swapping. For example, 0x2F less 0x20 gives 0x0F once Fluid
        ' is checked.
        Assert.Equal(&H20, register(Sub() main.chkTechnologyFluid.Checked = False))
        Assert.Equal(&H21, register(Sub() main.cbxPatternEnabled.Checked = True))
        Assert.Equal(&H23, register(Sub() main.rbtnPattern720.Checked = True))
        Assert.Equal(&H27, register(Sub() main.cbxPatternRotating.Checked = True))
        Assert.Equal(&H2F, register(Sub() main.cbxPatternColorSwapping.Checked = True))
        Assert.Equal(&HF, register(Sub() main.chkTechnologyFluid.Checked = True))
        Assert.Equal(&HD, register(Sub() main.rbtnPattern1080.Checked = True))
        ' The pattern boxes are cleared again because later tests reuse this main window, and this
        ' test's first value assumes they start off.
        OnUi(Sub()
                 main.cbxPatternEnabled.Checked = False
                 main.cbxPatternRotating.Checked = False
                 main.cbxPatternColorSwapping.Checked = False
             End Sub)
    End Sub
End Class
