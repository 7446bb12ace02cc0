' FormCapture driven as a person would, from the stand-ins' folder (the README's start command)
' over temporary units files. Needs DISPLAY (Xvfb), Debian's ffmpeg/ffplay and xdotool.
Public Class FormCaptureTests
    Implements IDisposable

    ''' <summary>
    ''' Unit lines in the units file format: a 4K unit with an input signal and an HD unit without
    ''' one.
    ''' </summary>
    Private Const Unit4K As String = "unit serial=SY4K0001 pid=0004 input=640x480@60"
    Private Const UnitHD As String = "unit serial=SYHD0002 pid=0002 input=none"
    ''' <summary>
    ''' Expected video device names, built from product class and serial.
    ''' </summary>
    Private Shared ReadOnly Video4K As String = "SYRILIA USB Capture 4K SY4K0001"
    Private Shared ReadOnly VideoHD As String = "SYRILIA USB Capture HD SYHD0002"

    ''' <summary>
    ''' GetTempFileName creates the file empty; the constructor points SYRILIA_UNITS at it.
    ''' </summary>
    Private ReadOnly unitsFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' Texts of the dialogs Answer closed, as "caption: text".
    ''' </summary>
    Private ReadOnly shown As New List(Of String)
    Private form As TelraRia.FormCapture

    Public Sub New()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        ' xUnit builds a new instance for each test, so each test walks up to the ffmpeg stubs
        ' folder and makes it the working directory before any form starts tools.
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "ffmpeg"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Directory.SetCurrentDirectory(Path.Combine(dir, "stubs", "ffmpeg"))
        Environment.SetEnvironmentVariable("SYRILIA_UNITS", unitsFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test, closing that test's form and removing its units file.
        If form IsNot Nothing Then form.Close() : form.Dispose()
        File.Delete(unitsFile)
    End Sub

    Private Sub Open(ParamArray units() As String)
        ' The units are written before the form is built, so the form lists them when it opens; no
        ' units leaves the file empty.
        File.WriteAllLines(unitsFile, units)
        form = New TelraRia.FormCapture
        form.Show()
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        ' Find searches nested containers too, and the first match is taken.
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    Private Function Items(name As String) As String()
        Return Ctl(Of ComboBox)(name).Items.Cast(Of String).ToArray()
    End Function

    Private Function Slot(slotNo As Integer) As Process
        ' Reads the non-public process property for slot 1 or slot 2; it is Nothing until that
        ' slot starts a process.
        Return DirectCast(GetType(TelraRia.FormCapture).GetProperty(If(slotNo = 1, "ffProcess", "ffProcess2"),
            Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), Process)
    End Function

    Private Function N(name As String, slotNo As Integer) As String
        ' Slot 2's controls carry a "2" suffix: N("btnPlay", 2) gives "btnPlay2".
        Return If(slotNo = 1, name, name & "2")
    End Function

    ''' <summary>
    ''' Polls on the test thread with DoEvents between checks, so the form's events and timers keep
    ''' running; returns False once ms has passed without success.
    ''' </summary>
    Private Shared Function WaitFor(cond As Func(Of Boolean), ms As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            If sw.ElapsedMilliseconds > ms Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Shared Function Run(file As String, args As String) As String
        ' Reading all output before WaitForExit keeps a full pipe from blocking the child.
        Dim p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    ' Runs act while answering what it opens: a message box is noted (caption: text) and closed,
    ' the save dialog is given savePath and saved.
    Private Sub Answer(act As Action, Optional savePath As String = Nothing)
        ' A forms timer still ticks while act waits in a modal dialog's loop, which is how the
        ' dialog gets answered from the same thread.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                ' Every form other than the one under test is answered; the copy lets forms close
                ' during the loop.
                For Each f In Application.OpenForms.Cast(Of Form).Where(Function(o) o IsNot form).ToArray()
                    If f.Text = "Choose path of the saved video" Then
                        ' The empty combo box is the save dialog's file name field.
                        f.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "").Text = savePath
                        f.Controls.OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick()
                    Else
                        ' Any other form is taken to be a message box, and its private text is
                        ' read by reflection.
                        shown.Add(f.Text & ": " & CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                        f.Close()
                    End If
                Next
            End Sub
        t.Start()
        Try
            act()
        Finally
            ' Disposing the timer stops it, so later dialogs are not answered.
            t.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub OneUnitFillsSlotOneOnly()
        Open(Unit4K)
        Assert.Equal({Video4K}, Items("cbxVideoDevices"))
        Assert.Equal({"Digital Audio Interface (SYRILIA USB Capture SY4K0001)"}, Items("cbxAudioDevices"))
        ' The input's size first, then the usual sizes up to 4096x2160, each once.
        Assert.Equal({"640x480", "800x600", "1024x768", "1280x720", "1280x1024", "1600x1200", "1920x1080", "2560x1440", "3840x2160", "4096x2160"}, Items("cbxResolutions"))
        ' Eight rates are listed, and the last, 60, is selected.
        Assert.Equal({"23.98", "24", "25", "29.97", "30", "50", "59.94", "60"}, Items("cbxFrameRate"))
        Assert.Equal("60", Ctl(Of ComboBox)("cbxFrameRate").Text)
        ' With one unit, every slot 2 box is empty and disabled.
        For Each box In {"cbxVideoDevices2", "cbxAudioDevices2", "cbxResolutions2", "cbxFrameRate2"}
            Assert.Empty(Items(box))
            Assert.False(Ctl(Of ComboBox)(box).Enabled, box)
        Next
    End Sub

    <Fact>
    Public Sub TwoUnitsFillBothSlotsAndSlotTwoListsItsOwnUnit()
        ' The bootloader and non-working units are left out, so only two devices are listed.
        Open(Unit4K, UnitHD, "unit serial=SYBOOT03 mode=bootloader", "unit serial=SYSICK04 working=no")
        Assert.Equal({Video4K, VideoHD}, Items("cbxVideoDevices2"))
        Assert.Equal(2, Items("cbxAudioDevices2").Length)
        ' Choosing the HD unit in slot 2 lists resolutions up to 1920x1080 there, while slot 1
        ' still starts with the 4K unit's input size.
        Ctl(Of ComboBox)("cbxVideoDevices2").SelectedItem = VideoHD
        Assert.Equal("1920x1080", Items("cbxResolutions2").Last())
        Assert.Equal("640x480", Items("cbxResolutions").First())
    End Sub

    <Fact>
    Public Sub NoUnitLeavesAllEmptyAndPlayAsksForADevice()
        Open()
        For Each box In {"cbxVideoDevices", "cbxAudioDevices", "cbxResolutions", "cbxFrameRate", "cbxVideoDevices2"}
            Assert.Empty(Items(box))
            Assert.False(Ctl(Of ComboBox)(box).Enabled, box)
        Next
        ' With nothing selected, Play shows a single box and starts no process.
        Answer(Sub() Ctl(Of Button)("btnPlay").PerformClick())
        Assert.Single(shown)
        Assert.EndsWith(": Please select a video and an audio device.", shown(0))
        Assert.Null(Slot(1))
    End Sub

    <Fact>
    Public Sub RecordWithoutFrameRateAsksForOne()
        Open(Unit4K, UnitHD)
        ' SelectedIndex -1 clears slot 2's frame rate.
        Ctl(Of ComboBox)("cbxFrameRate2").SelectedIndex = -1
        Answer(Sub() Ctl(Of Button)("btnRecord2").PerformClick())
        Assert.Single(shown)
        Assert.EndsWith(": Please select a resolution and a frame rate.", shown(0))
        Assert.Null(Slot(2))
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub FrameRatesFollowTheResolution(slotNo As Integer)
        Open(Unit4K, UnitHD)
        Dim res = Ctl(Of ComboBox)(N("cbxResolutions", slotNo))
        Dim rate = Ctl(Of ComboBox)(N("cbxFrameRate", slotNo))
        ' The rate list shrinks as the resolution grows, and the highest listed rate is chosen:
        ' 4096x2160 gives 24, 3840x2160 gives 30, 2560x1440 lists all eight and gives 60.
        res.SelectedItem = "4096x2160"
        Assert.Equal({"23.98", "24"}, Items(N("cbxFrameRate", slotNo)))
        Assert.Equal("24", rate.Text)
        res.SelectedItem = "3840x2160"
        Assert.Equal({"23.98", "24", "25", "29.97", "30"}, Items(N("cbxFrameRate", slotNo)))
        Assert.Equal("30", rate.Text)
        res.SelectedItem = "2560x1440"
        Assert.Equal(8, rate.Items.Count)
        Assert.Equal("60", rate.Text)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub PreviewPlaysInItsTitledWindowUntilStop(slotNo As Integer)
        Open(Unit4K, UnitHD)
        Ctl(Of Button)(N("btnPlay", slotNo)).PerformClick()
        Dim player = Slot(slotNo)
        ' xdotool prints a window id when a title matches the anchored pattern, so non-empty
        ' output means the preview window is open.
        Assert.True(WaitFor(Function() Run("xdotool", String.Format("search --name ""^Video #{0} : Press F key for fullscreen$""", slotNo)) <> "", 15000))
        ' /proc/<pid>/comm holds the process name, showing the slot's process is the player.
        Assert.Equal("ffplay", File.ReadAllText(String.Format("/proc/{0}/comm", player.Id)).Trim())
        Assert.Equal("Playing...", Ctl(Of Label)(N("lblRecording", slotNo)).Text)
        ' Refresh stays disabled while a preview runs.
        Assert.False(Ctl(Of Button)("btnRefresh").Enabled)
        Ctl(Of Button)(N("btnStop", slotNo)).PerformClick()
        Assert.True(player.WaitForExit(5000))
        Assert.Equal("Stopped.", Ctl(Of Label)(N("lblRecording", slotNo)).Text)
        Assert.True(Ctl(Of Button)(N("btnPlay", slotNo)).Enabled And Ctl(Of Button)("btnRefresh").Enabled)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub RecordWritesAviWithTimeShownUntilStop(slotNo As Integer)
        Open(Unit4K, UnitHD)
        ' A GUID name containing a space checks that the path survives quoting.
        Dim avi = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & " rec.avi")
        ' The audio box is editable: quotes and a trailing backslash typed there are dropped.
        Ctl(Of ComboBox)(N("cbxAudioDevices", slotNo)).Text = """Digital Audio Interface (SYRILIA USB Capture SY4K0001)\"
        Answer(Sub() Ctl(Of Button)(N("btnRecord", slotNo)).PerformClick(), avi)
        ' No message box means the recording started without complaint.
        Assert.Empty(shown)
        Assert.Equal(String.Format("Recording video to ""{0}""", avi), form.Controls.OfType(Of StatusStrip).First().Items("lblStatus").Text)
        ' The elapsed label should reach two seconds within five.
        Assert.True(WaitFor(Function() Ctl(Of Label)(N("lblTime", slotNo)).Text = "Elapsed : 00:00:02", 5000))
        Assert.Equal("Recording...", Ctl(Of Label)(N("lblRecording", slotNo)).Text)
        Dim encoder = Slot(slotNo)
        Ctl(Of Button)(N("btnStop", slotNo)).PerformClick()
        Assert.True(encoder.WaitForExit(10000))
        ' Stop is expected to let the encoder finish cleanly with exit code 0.
        Assert.Equal(0, encoder.ExitCode)
        ' ffprobe prints one CSV line per stream: video at 640x480, the input's size and the first
        ' listed resolution, then audio.
        Assert.Equal("video,640,480" & vbLf & "audio" & vbLf, Run("ffprobe", String.Format("-v error -show_entries stream=codec_type,width,height -of csv=p=0 ""{0}""", avi)))
        File.Delete(avi)
    End Sub

    <Fact>
    Public Sub PreviewOfAUnitUnpluggedSinceEndsAndFreesTheSlot()
        Open(Unit4K)
        ' The unit disappears after the form has listed it, so the preview fails on its own.
        File.WriteAllText(unitsFile, "")
        Ctl(Of Button)("btnPlay").PerformClick()
        Assert.True(WaitFor(Function() Ctl(Of Button)("btnPlay").Enabled, 5000))
        Assert.False(Ctl(Of Button)("btnStop").Enabled)
        Assert.Equal("Stopped.", Ctl(Of Label)("lblRecording").Text)
        ' A non-zero exit code shows the player ended by failing, not by Stop.
        Assert.NotEqual(0, Slot(1).ExitCode)
    End Sub

    <Fact>
    Public Sub RecordingThatEndsByItselfFreesTheSlot()
        Open(Unit4K)
        File.WriteAllText(unitsFile, "")
        Answer(Sub() Ctl(Of Button)("btnRecord").PerformClick(), Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".avi"))
        Assert.True(WaitFor(Function() Ctl(Of Button)("btnRecord").Enabled, 5000))
        ' WaitFor returning False shows the label stayed "Stopped." for the whole 500 ms.
        Assert.False(WaitFor(Function() Ctl(Of Label)("lblRecording").Text <> "Stopped.", 500))
        Assert.True(Ctl(Of Button)("btnRefresh").Enabled)
        ' A preview started next is stopped, not taken for the ended recording.
        File.WriteAllLines(unitsFile, {Unit4K})
        Ctl(Of Button)("btnPlay").PerformClick()
        Ctl(Of Button)("btnStop").PerformClick()
        ' Stop must end this new player within five seconds.
        Assert.True(Slot(1).WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub RefreshFindsUnitsPluggedInSince()
        Open(Unit4K)
        ' The second unit is added to the file after the form opens, so only Refresh can find it.
        File.WriteAllLines(unitsFile, {Unit4K, UnitHD})
        Ctl(Of Button)("btnRefresh").PerformClick()
        Assert.True(Ctl(Of ComboBox)("cbxVideoDevices2").Enabled)
        Assert.Equal({Video4K, VideoHD}, Items("cbxVideoDevices2"))
        ' Refresh also fills slot 2's frame rates, all eight of them.
        Assert.Equal(8, Items("cbxFrameRate2").Length)
    End Sub

    <Fact>
    Public Sub AboutNamesTheMakerAndFFmpeg()
        Open()
        ' The first entry of the Help menu opens the About box.
        Dim about = form.MainMenuStrip.Items.Cast(Of ToolStripMenuItem).Single(Function(m) m.Text = "Help").DropDownItems(0)
        Answer(Sub() about.PerformClick())
        Assert.Single(shown)
        Assert.StartsWith("About: ", shown(0))
        ' The text ends with the version, the maker and the FFmpeg notice, separated by CRLF.
        Assert.EndsWith(" 1.0.0" & vbCrLf & "SYRILIA INC." & vbCrLf & "This program uses the FFmpeg library in order to preview and record.", shown(0))
    End Sub

    <Fact>
    Public Sub ExitMenuEndsTheProgramAndItsPreview()
        File.WriteAllLines(unitsFile, {Unit4K})
        ' Runs the program as a separate process so Exit can end it, and its child player, for
        ' real.
        Dim program = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TelraRia.exe") & """") With {.UseShellExecute = False})
        Dim preview As Func(Of Boolean) = Function() Run("xdotool", "search --name ""^Video #1 : Press F key for fullscreen$""") <> ""
        Dim player As Process = Nothing
        Try
            Dim window = ""
            Assert.True(WaitFor(Function()
                                    ' Waits up to 20 s for the visible main window titled with its
                                    ' version, and keeps the first id xdotool prints.
                                    window = Run("xdotool", "search --onlyvisible --name ""^TelraRia \(Version 1\.0\.0\)$""").Split(vbLf(0))(0)
                                    Return window <> ""
                                End Function, 20000))
            ' The pause lets the window finish drawing before clicks are sent by position.
            Threading.Thread.Sleep(1000)
            ' Click positions are relative to the window.
            Run("xdotool", "mousemove --window " & window & " 291 207 click 1") ' Play
            Assert.True(WaitFor(preview, 15000))
            ' pgrep -P prints the program's child processes; a single child, the player, is
            ' expected.
            player = Process.GetProcessById(CInt(Run("pgrep", "-P " & program.Id)))
            ' The window is raised above the preview, and the first click opens a menu, which must
            ' not end the program.
            Run("xdotool", "windowraise " & window)
            Run("xdotool", "mousemove --window " & window & " 20 12 click 1")
            Threading.Thread.Sleep(500)
            Assert.False(program.HasExited)
            ' The second click picks the menu item that ends the program, which should exit with
            ' code 0.
            Run("xdotool", "mousemove --window " & window & " 60 39 click 1")
            Assert.True(program.WaitForExit(10000))
            Assert.Equal(0, program.ExitCode)
            ' The preview window must close along with the program.
            Assert.True(WaitFor(Function() Not preview(), 5000))
        Finally
            ' Both processes are killed if still running, so a failed test leaves nothing behind.
            If Not program.HasExited Then program.Kill()
            If player IsNot Nothing AndAlso Not player.HasExited Then player.Kill()
        End Try
    End Sub
End Class
