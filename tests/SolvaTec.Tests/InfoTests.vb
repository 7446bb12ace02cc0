''' <summary>
''' Tests the report window opened from the main window. Each test writes the units file, opens the
''' window with Ui.GetInfo, and reads its lists on the forms' thread through Report or Row. Boxes
''' holds only the message boxes shown by Show Info, because GetInfo clears it first. Some tests
''' point the helpers at folders under Work through environment variables and reset those variables
''' afterwards, so later tests are not affected.
''' </summary>
<Collection("ui")>
Public Class InfoTests
    Private Const Unit As String = "serial=SY0101 pid=0004 usb=3 mode=running input=1920x1080@60 fx3=1.8 fpga=2.3 edid=4"

    ''' <summary>
    ''' Flattens the general list into "name=value" lines and adds " (red)" to red rows, so a
    ''' warning can be checked as plain text.
    ''' </summary>
    Private Shared Function Report(info As SolvaTec.Info) As String
        Return OnUi(Function() String.Join(vbLf, info.LstInfoGeneral.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "=" & i.SubItems(1).Text & If(i.ForeColor = Drawing.Color.Red, " (red)", ""))))
    End Function

    <Fact> Public Sub GetInfoFillsBothListsFromSysteminfoAndDevcon()
        SetUnits(Unit)
        Dim info As SolvaTec.Info = GetInfo()
        Dim general As String = Report(info)
        For Each expected In {"Device enumerated=Yes", "Product=4K2USB3", "SYRILIA Device USB Connection=USB 3.0", "SYRILIA Audio device available=Yes",
                              "SYRILIA HID device available=Yes", "SYRILIA Device in bootloader=No", "SYRILIA device detected=Detected!"}
            ' Adding a newline to both sides makes each expected entry match a whole line, not
            ' just the start of a longer value.
            Assert.Contains(expected & vbLf, general & vbLf)
        Next
        Assert.DoesNotContain("(red)", general)
        ' A healthy unit produces no message box while the report is built.
        Assert.Empty(Boxes)
        Assert.Equal(Environment.MachineName.ToUpper(), Row(info.LstInfo, "Host Name").SubItems(1).Text)
        Assert.Contains("-based PC", Row(info.LstInfo, "System Type").SubItems(1).Text)
        Assert.Contains(": SYRILIA 4K2USB3 Video", Row(info.LstInfo, "USB 3.0 drivers versions").SubItems(1).Text)
        Assert.Contains(Environment.ProcessorCount & " devices", Row(info.LstInfo, "Processors").SubItems(1).Text)
        ' Row returns Nothing when no item has that text.
        Assert.Null(Row(info.LstInfo, "[01]"))
    End Sub

    <Theory>
    <InlineData("usb=2", "SYRILIA Device USB Connection=USB 2.0 - You must connect the device in a USB 3.0 port! (red)")>
    <InlineData("mode=bootloader", "SYRILIA Device in bootloader=Yes (red)")>
    <InlineData("audio=no", "SYRILIA Audio device available=No (red)")>
    <InlineData("hid=no", "SYRILIA HID device available=No (red)")>
    <InlineData("", "Device enumerated=No (red)")>
    Public Sub GetInfoWarnsOfWhatIsWrong(change As String, warning As String)
        ' An empty change writes no units at all, so the report finds no device.
        If change = "" Then SetUnits() Else SetUnits(Unit & " " & change)
        Dim general As String = Report(GetInfo())
        Assert.Contains(warning & vbLf, general & vbLf)
        ' Each failing case is expected to add a notice box about the USB 3.0 driver as well as
        ' the red row.
        Assert.Contains(Boxes, Function(b) b.StartsWith("Notice : In order to have the latest USB 3.0 driver"))
    End Sub

    ' The last controller has no driver, so devcon's report of it is short.
    <Fact> Public Sub ListsEachUsb3ControllerWithItsDriverVersion()
        ' Builds a sysfs-like tree with two PCI devices whose class 0x0c0330 is the PCI code for
        ' an xHCI USB controller.
        For Each slot In {"14", "15"}
            Dim sysfs As String = Path.Combine(Work, "sys", "bus", "pci", "devices", "0000:00:" & slot & ".0")
            Directory.CreateDirectory(sysfs)
            File.WriteAllText(Path.Combine(sysfs, "class"), "0x0c0330")
            File.WriteAllText(Path.Combine(sysfs, "vendor"), "0x8086")
            File.WriteAllText(Path.Combine(sysfs, "device"), "0xa36d")
        Next
        ' Only slot 14 gets a driver link; -n replaces an existing link instead of following it,
        ' and the wait ensures the link exists before the report runs.
        Process.Start("ln", "-sfn " & Work & " " & Path.Combine(Work, "sys", "bus", "pci", "devices", "0000:00:14.0", "driver")).WaitForExit()
        ' Points the devcon helper at the fake tree; the variable is cleared in Finally so other
        ' tests see the default tree.
        Environment.SetEnvironmentVariable("DEVCON_SYSFS", Path.Combine(Work, "sys"))
        Try
            SetUnits(Unit)
            Dim general As String = Report(GetInfo())
            Assert.Contains("USB 3.0 controller #0=USB 3.0 eXtensible Host Controller" & vbLf, general)
            ' The driver version is expected to equal the running kernel release.
            Assert.Contains("USB 3.0 controller driver version #0=" & File.ReadAllText("/proc/sys/kernel/osrelease").Trim(), general)
            Assert.DoesNotContain("USB 3.0 controller #1", general)
        Finally
            Environment.SetEnvironmentVariable("DEVCON_SYSFS", Nothing)
        End Try
    End Sub

    <Fact> Public Sub CopyPutsTheReportOnTheXClipboard()
        SetUnits(Unit)
        Dim info As SolvaTec.Info = GetInfo()
        OnUi(Sub() info.btnCopy.PerformClick())
        ' Mono may send the new owner to the X server only when its loop next runs: ask again until it answers.
        Dim text As String = ""
        ' Polls up to 50 times, 100 ms apart, so the clipboard has about five seconds to show the
        ' text.
        For i As Integer = 1 To 50
            ' xclip -o prints the clipboard selection, and the whole output is read before it is
            ' checked.
            Dim xclip As New Process With {.StartInfo = New ProcessStartInfo("xclip", "-o -selection clipboard") With {.UseShellExecute = False, .RedirectStandardOutput = True}}
            xclip.Start()
            text = xclip.StandardOutput.ReadToEnd()
            If text <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The copied report separates its lines with CR alone and starts with the general header,
        ' then the date.
        Assert.StartsWith("---------------------- GENERAL INFORMATION ----------------------" & vbCr & "Date : ", text)
        Assert.Contains(vbCr & "Product :      4K2USB3" & vbCr, text)
        Assert.Contains(vbCr & "Host Name :      " & Environment.MachineName.ToUpper() & vbCr, text)
    End Sub

    <Fact> Public Sub EmailSendsTheReportThroughTheConfiguredServer()
        SetUnits(Unit)
        ' These settings go into the shared default settings object, so the send uses the local
        ' server and a password the server is also given.
        SolvaTec.My.MySettings.Default("SmtpHost") = "localhost"
        SolvaTec.My.MySettings.Default("SmtpPassword") = "configured password"
        Dim info As SolvaTec.Info = GetInfo()
        Dim start As New ProcessStartInfo(Path.Combine(Root, "stubs", "smtp", "server.py")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("SMTP_PASSWORD") = "configured password"
        Dim server As Process = Process.Start(start)
        Try
            ' Reading the server's first output line waits until it is listening, so the click
            ' cannot reach a closed port.
            Assert.StartsWith("SMTP stand-in on port 587", server.StandardOutput.ReadLine())
            OnUi(Sub() info.btnSend.PerformClick())
            Assert.Contains("Email sent successfully!", Boxes)
            ' Single asserts that exactly one message landed in Work/mail, the folder SMTP_MAILDIR
            ' names.
            Dim mail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(Work, "mail"), "*.eml").Single())
            ' The login and recipient headers are checked to confirm which account and address the
            ' mail went through.
            Assert.Contains("X-Login: sender@mail.example" & vbCrLf, mail)
            Assert.Contains("X-Rcpt-To: support@vendor.example" & vbCrLf, mail)
            Assert.Contains("Subject: System Information of " & Environment.MachineName.ToUpper() & vbCrLf, mail)
            Assert.Contains("SYRILIA Device USB Connection :      USB 3.0", mail)
        Finally
            ' Killing the server in Finally keeps it from outliving a failed test.
            server.Kill()
        End Try
    End Sub

    <Fact> Public Sub FindDriversOpensASearchForTheComputer()
        SetUnits(Unit)
        ' The vendor and product files are read only while GetInfo builds the report, so the
        ' variable is cleared right after.
        File.WriteAllText(Path.Combine(Work, "sys_vendor"), "Dell Inc.")
        File.WriteAllText(Path.Combine(Work, "product_name"), "Latitude 7490")
        Environment.SetEnvironmentVariable("SYSTEMINFO_DMI", Work)
        Dim info As SolvaTec.Info = GetInfo()
        Environment.SetEnvironmentVariable("SYSTEMINFO_DMI", Nothing)
        OnUi(Sub() info.btnFindDrivers.PerformClick())
        ' urls.txt is the file XDG_OPEN_LOG names; the URL is opened asynchronously, so the test
        ' waits for the file to appear.
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(Work, "urls.txt"))))
        Dim url As String = File.ReadAllText(Path.Combine(Work, "urls.txt")).Trim()
        ' The query joins vendor, product and "drivers download" with + for each space.
        Assert.Equal("http://www.google.com/search?q=Dell+Inc.+Latitude+7490+drivers+download", url)
    End Sub

    <Fact> Public Sub CloseClosesTheReportWindow()
        Dim info As SolvaTec.Info = GetInfo()
        OnUi(Sub() info.cmdClose.PerformClick())
        ' IsDisposed is read on the forms' thread, where the close happened.
        Assert.True(OnUi(Function() info.IsDisposed))
    End Sub
End Class
