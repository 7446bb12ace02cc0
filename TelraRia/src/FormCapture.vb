' Runs two independent capture slots. Each slot either previews a DirectShow video device through
' ffplay or records that device plus an audio device to an AVI file through ffmpeg; both
' executables are looked up in the current working directory. The device, resolution and
' frame-rate lists come from running ffplay in listing mode and parsing what it writes to standard
' error. The combo boxes chain: picking a device relists resolutions, and picking a resolution
' rebuilds the frame rates. Each slot keeps its own process, stdin writer and stopwatch, and a
' one-second-style timer refreshes the elapsed labels and sends a slot through its Stop handler
' when its process exits by itself.
Imports System.IO
Imports System.Runtime.InteropServices ' So we can access the DLL for the CTRL+C signal

Public Class FormCapture
    ''' <summary>
    ''' Holds the short-lived listing run of ffplay; ListDevices and the two-argument
    ''' ListResolutions each replace it with a new process and close it when parsing ends.
    ''' </summary>
    Private Property ffProcessInfo As Process ' Used to access info of the resolutions and the framerates
    ''' <summary>
    ''' Slot 1's running preview or recording process, polled by Timer1_Tick through HasExited; the
    ''' parameterless ListResolutions also stores its listing run here, replacing any slot 1
    ''' reference.
    ''' </summary>
    Private Property ffProcess As Process ' Used to play video and record with audio
    ''' <summary>
    ''' Slot 2's counterpart of ffProcess, touched only by the slot 2 handlers, CloseProcess(2) and
    ''' the timer.
    ''' </summary>
    Private Property ffProcess2 As Process ' Used to play video and record with audio

    Private Property thread As Threading.Thread

    ''' <summary>
    ''' These run only while their slot records; the timer shows elapsed time only when IsRunning is
    ''' true, so previews show no clock.
    ''' </summary>
    Private stopWatch As Stopwatch
    Private stopWatch2 As Stopwatch

    ''' <summary>
    ''' Standard input of slot 1's ffmpeg while it records, and Nothing otherwise; CloseProcess uses
    ''' that to choose between sending "q" and calling Kill.
    ''' </summary>
    Dim myStreamWriter As System.IO.StreamWriter
    Dim myStreamWriter2 As System.IO.StreamWriter

    ''' <summary>
    ''' Binds the Windows API call that sends a console control event to a process group, declared
    ''' here with Short parameters.
    ''' </summary>
    <DllImport("Kernel32")>
    Public Shared Sub GenerateConsoleCtrlEvent(ByVal dwCtrlEvent As Short, ByVal dwProcessGroupId As Short)
    End Sub

    ''' <summary>
    ''' The lists are filled before the stopwatches exist, and Timer1 is enabled last, so no Tick
    ''' can read a stopwatch that is still Nothing. The title shows the assembly name plus
    ''' Major.Minor.Build, with the revision left out.
    ''' </summary>
    Private Sub FormCapture_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = My.Application.Info.AssemblyName + String.Format(" (Version {0}.{1}.{2})", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)

        RefreshAll()
        stopWatch = New Stopwatch
        stopWatch2 = New Stopwatch

        lblRecording.Text = ""
        lblTime.Text = ""

        lblRecording2.Text = ""
        lblTime2.Text = ""

        btnStop.Enabled = False
        btnPlay.Enabled = True
        btnRecord.Enabled = True

        btnStop2.Enabled = False
        btnPlay2.Enabled = True
        btnRecord2.Enabled = True

        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' CloseProcess swallows every exception, so closing with a slot that never started, where Kill
    ''' is called on Nothing, passes quietly.
    ''' </summary>
    Private Sub FormCapture_Close(sender As Object, e As EventArgs) Handles Me.FormClosing
        CloseProcess(1)
        CloseProcess(2)
    End Sub

    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click

        ' A preview opens only the video input, so the audio box is not checked here.
        If cbxVideoDevices.Text = "" Then
            MsgBox("Please select a video and an audio device.")
            Exit Sub
        End If

        ' Or evaluates both sides, and either empty box stops the click.
        If cbxResolutions.Text = "" Or cbxFrameRate.Text = "" Then
            MsgBox("Please select a resolution and a frame rate.")
            Exit Sub
        End If

        lblStatus.Text = "Streaming"
        Dim ffplayPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffplay.exe")
        ' For example, 1920x1080 at 60 on device Cam gives -video_size 1920x1080 -framerate 60 -i
        ' video="Cam". The -rtbufsize 1500M option enlarges the real-time capture buffer.
        Dim arguments = String.Format("-f dshow -rtbufsize 1500M -video_size {0} -framerate {1} -i video=""{2}"" -window_title ""Video #1 : Press F key for fullscreen""", cbxResolutions.Text, cbxFrameRate.Text, cbxVideoDevices.Text)

        ffProcess = New Process

        ffProcess.StartInfo.FileName = ffplayPath
        ffProcess.StartInfo.Arguments = arguments
        ' UseShellExecute must be False for CreateNoWindow to apply. That flag hides only the
        ' console; ffplay's own video window still opens.
        ffProcess.StartInfo.UseShellExecute = False
        ffProcess.StartInfo.CreateNoWindow = True
        ' Standard input is not redirected here, so myStreamWriter stays Nothing and CloseProcess
        ' ends a preview with Kill.
        ffProcess.Start()

        lblRecording.Text = "Playing..."
        lblTime.Text = ""

        btnStop.Enabled = True
        btnPlay.Enabled = False
        btnRecord.Enabled = False
        ' Refresh stays disabled while a slot runs, because relisting clears and reselects the
        ' device and resolution boxes.
        btnRefresh.Enabled = False
    End Sub

    ''' <summary>
    ''' The process is closed first; the stopwatch is then stopped and reset, so the timer stops
    ''' updating lblTime, which keeps its last value.
    ''' </summary>
    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        CloseProcess(1)
        stopWatch.Stop()
        stopWatch.Reset()

        lblStatus.Text = ""
        lblRecording.Text = "Stopped."

        btnPlay.Enabled = True
        btnRecord.Enabled = True
        btnStop.Enabled = False
        btnRefresh.Enabled = True
    End Sub

    ''' <summary>
    ''' A videoNumber of 1 selects slot 1, and any other value selects slot 2. A writer is present
    ''' only during a recording: "q" asks ffmpeg to quit and finish writing the file, and closing
    ''' the writer sends it down the pipe. A preview has no writer and is killed. Any exception
    ''' skips the button reset below, but both Stop handlers reset the buttons themselves.
    ''' </summary>
    Private Sub CloseProcess(videoNumber As Integer)
        Try
            If videoNumber = 1 Then
                If myStreamWriter IsNot Nothing Then
                    myStreamWriter.Flush()
                    myStreamWriter.Write("q")
                    myStreamWriter.Close()
                    ' Clearing the writer means a later stop on this slot takes the Kill branch
                    ' unless a new recording sets the writer again.
                    myStreamWriter = Nothing
                Else
                    ffProcess.Kill()
                End If
            Else
                If myStreamWriter2 IsNot Nothing Then
                    myStreamWriter2.Flush()
                    myStreamWriter2.Write("q")
                    myStreamWriter2.Close()
                    myStreamWriter2 = Nothing
                Else
                    ffProcess2.Kill()
                End If
            End If

            If videoNumber = 1 Then
                btnStop.Enabled = False
                btnPlay.Enabled = True
                btnRecord.Enabled = True
            Else
                btnStop2.Enabled = False
                btnPlay2.Enabled = True
                btnRecord2.Enabled = True
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Follows the same checks as Play, then asks for an output path before starting ffmpeg.
    ''' Cancelling the dialog leaves the slot idle.
    ''' </summary>
    Private Sub btnRecord_Click(sender As Object, e As EventArgs) Handles btnRecord.Click
        Dim saveFileDialog1 As New SaveFileDialog
        Dim path As String

        If cbxVideoDevices.Text = "" Then
            MsgBox("Please select a video and an audio device.")
            Exit Sub
        End If

        If cbxResolutions.Text = "" Or cbxFrameRate.Text = "" Then
            MsgBox("Please select a resolution and a frame rate.")
            Exit Sub
        End If

        saveFileDialog1.Title = "Choose path of the saved video"
        ' Only .avi is offered, and ffmpeg picks the container from the output file's extension.
        saveFileDialog1.Filter = "(*.avi)|*.avi"
        saveFileDialog1.RestoreDirectory = True

        If saveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            path = saveFileDialog1.FileName
        Else
            Exit Sub
        End If

        Dim ffmpegPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffmpeg.exe")
        ' Quotes are stripped from the audio name and trailing backslashes trimmed, so it cannot
        ' break the audio="..." quoting; for example, Mic "A"\ becomes Mic A. The -q 1 option sets
        ' the highest quality scale. The -y option overwrites an existing file without asking,
        ' since the save dialog has already chosen the path.
        Dim arguments = String.Format("-f dshow -rtbufsize 1500M -video_size {0} -framerate {1} -i video=""{2}"":audio=""{3}"" -q 1 ""{4}"" -y", cbxResolutions.Text, cbxFrameRate.Text, cbxVideoDevices.Text, cbxAudioDevices.Text.Replace("""", "").TrimEnd("\"c), path)

        ffProcess = New Process

        ffProcess.StartInfo.FileName = ffmpegPath
        ffProcess.StartInfo.Arguments = arguments
        ffProcess.StartInfo.UseShellExecute = False
        ffProcess.StartInfo.CreateNoWindow = True
        ' Redirecting standard input is what later lets CloseProcess send "q" instead of killing
        ' the recording.
        ffProcess.StartInfo.RedirectStandardInput = True
        ffProcess.Start()

        ' Keeping this writer marks slot 1 as recording for CloseProcess and the timer.
        myStreamWriter = ffProcess.StandardInput

        btnStop.Enabled = True
        btnPlay.Enabled = False
        btnRecord.Enabled = False
        btnRefresh.Enabled = False

        lblStatus.Text = String.Format("Recording video to ""{0}""", path)

        ' The stopwatch starts after the process has started; the next tick switches the label to
        ' "Recording..." and shows the clock.
        stopWatch.Start()

    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RefreshAll()
    End Sub

    ''' <summary>
    ''' ListDevices selects the first device, and each selection already relists resolutions; the
    ''' explicit calls below also cover boxes left empty, which then become disabled.
    ''' </summary>
    Private Sub RefreshAll()
        ListDevices()
        ' These run before ListResolutions, whose SelectedIndex change then replaces the full eight
        ' rates with the list its first resolution allows, in box 1 and box 2.
        ListFrameRates(cbxVideoDevices.Text, cbxFrameRate)
        ListFrameRates(cbxVideoDevices2.Text, cbxFrameRate2)
        ListResolutions(cbxVideoDevices.Text, cbxResolutions)
        ListResolutions(cbxVideoDevices2.Text, cbxResolutions2)
    End Sub

    ''' <summary>
    ''' Runs ffplay in device-listing mode and reads its standard error to the end, which blocks the
    ''' UI thread until ffplay exits. BeginOutputReadLine drains standard output in the background,
    ''' so that pipe cannot fill while standard error is read.
    ''' </summary>
    Private Sub ListDevices()
        Dim ffplayPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffplay.exe")
        Dim arguments = "-list_devices true -f dshow -i dummy"
        Dim arrDevices As String()
        Dim arrVideoInfo As String()
        Dim arrAudioInfo As String()

        Dim deviceLineNumber As Integer = 0
        Dim myStreamReader As System.IO.StreamReader
        Dim myStreamReadOutput As String

        ' Configure the Process to that we can read the outputs
        ffProcessInfo = New Process
        ffProcessInfo.StartInfo.FileName = ffplayPath
        ffProcessInfo.StartInfo.Arguments = arguments
        ffProcessInfo.StartInfo.UseShellExecute = False
        ffProcessInfo.StartInfo.RedirectStandardOutput = True
        ffProcessInfo.StartInfo.RedirectStandardError = True
        ffProcessInfo.StartInfo.CreateNoWindow = True

        ' Start process
        ffProcessInfo.Start()
        ffProcessInfo.BeginOutputReadLine()
        myStreamReader = ffProcessInfo.StandardError()
        myStreamReadOutput = myStreamReader.ReadToEnd

        ' Clear the combobox before using it
        cbxVideoDevices.Items.Clear()
        cbxVideoDevices2.Items.Clear()
        cbxAudioDevices.Items.Clear()
        cbxAudioDevices2.Items.Clear()
        cbxVideoDevices.Text = ""
        cbxVideoDevices2.Text = ""
        cbxAudioDevices.Text = ""
        cbxAudioDevices2.Text = ""

        ' Each piece is handled as one line of ffplay's listing; video devices come before the
        ' audio section header.
        arrDevices = myStreamReadOutput.Split(vbCrLf)

        ' A video line qualifies when it holds the fixed device-name marker. Its name is the text
        ' inside the first pair of double quotes: splitting on Chr(34) puts it at index 1. For
        ' example, [dshow] "Dev A" (video) splits into [dshow] , Dev A and (video).
        For Each lineInfo In arrDevices
            If lineInfo.Contains("SYRILIA") Then
                arrVideoInfo = lineInfo.Split(Chr(34))
                cbxVideoDevices.Items.Add(arrVideoInfo(1))
            End If

            If lineInfo.Contains("DirectShow audio devices") Then
                Exit For
            End If

            ' The counter advances only when the loop does not exit, so on exit it holds the index
            ' of the audio header line. If that header is never found, it ends at the array length
            ' and the audio loop below does not run.
            deviceLineNumber = deviceLineNumber + 1
        Next

        If cbxVideoDevices.Items.Count > 0 Then
            cbxVideoDevices.Enabled = True
        Else
            cbxVideoDevices.Enabled = False
        End If

        ' In case there is more than one SYRILIA device found
        If cbxVideoDevices.Items.Count >= 2 Then
            For Each deviceName As String In cbxVideoDevices.Items ' Add the devices names on the second combobox
                cbxVideoDevices2.Items.Add(deviceName)
            Next
            cbxVideoDevices2.Enabled = True ' Since SYRILIA devices can be previewed, the user can select it
        Else
            cbxVideoDevices2.Enabled = False
        End If

        ' From deviceLineNumber until the end, check the Audio devices
        For i As Integer = deviceLineNumber To arrDevices.Length - 1 Step 1
            If (arrDevices(i).Contains("Interface") Or arrDevices(i).Contains("SYRILIA")) And (Not arrDevices(i).Contains("Alternative name")) Then
                arrAudioInfo = arrDevices(i).Split(Chr(34))
                cbxAudioDevices.Items.Add(arrAudioInfo(1))
            End If
        Next

        If cbxAudioDevices.Items.Count > 0 Then
            cbxAudioDevices.Enabled = True
        Else
            cbxAudioDevices.Enabled = False
        End If

        ' In case there is more than one SYRILIA device found
        If cbxAudioDevices.Items.Count >= 2 Then
            For Each deviceName As String In cbxAudioDevices.Items ' Add the devices names on the second combobox
                cbxAudioDevices2.Items.Add(deviceName)
            Next
            cbxAudioDevices2.Enabled = True ' Since SYRILIA devices can be previewed, the user can select it
        Else
            cbxAudioDevices2.Enabled = False
        End If

        ' Setting SelectedIndex raises SelectedIndexChanged, which runs ListResolutions and
        ' launches ffplay once more for that slot.
        If cbxVideoDevices.Items.Count <> 0 Then
            cbxVideoDevices.SelectedIndex = 0
        End If

        If cbxVideoDevices2.Items.Count <> 0 Then
            cbxVideoDevices2.SelectedIndex = 0
        End If

        If cbxAudioDevices.Items.Count <> 0 Then
            cbxAudioDevices.SelectedIndex = 0
        End If

        If cbxAudioDevices2.Items.Count <> 0 Then
            cbxAudioDevices2.SelectedIndex = 0
        End If

        ' Everything is closed (puts the detail of options in case there is a device that is grabbed)
        ffProcessInfo.Close()
    End Sub

    ''' <summary>
    ''' Unlike the two-argument overload, this one appends to cbxResolutions without clearing it and
    ''' runs through ffProcess, so calling it while slot 1 is active would replace slot 1's process
    ''' reference.
    ''' </summary>
    Private Sub ListResolutions()
        Dim ffplayPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffplay.exe")
        Dim arguments = String.Format("-f dshow -list_options 1 -i video=""{0}""", cbxVideoDevices.Text)
        Dim resolution As String()

        Dim resolutionArray As String()
        Dim mystream As System.IO.StreamReader
        Dim myStreamoutput As String

        ' Needed to create again the process in the sub ListResolutions
        ffProcess = New Process

        ffProcess = New Process
        ffProcess.StartInfo.FileName = ffplayPath
        ffProcess.StartInfo.Arguments = arguments
        ffProcess.StartInfo.UseShellExecute = False
        ffProcess.StartInfo.RedirectStandardOutput = True
        ffProcess.StartInfo.RedirectStandardError = True
        ffProcess.StartInfo.CreateNoWindow = True
        ffProcess.Start()
        ffProcess.BeginOutputReadLine()

        mystream = ffProcess.StandardError()
        myStreamoutput = mystream.ReadToEnd

        ' Resolution lines are split using vbCrLf
        resolutionArray = myStreamoutput.Split(vbCrLf)

        For Each strResolution In resolutionArray
            resolution = strResolution.Split(" ")

            ' Lines are split on single spaces, and a size is taken from token 8 when it starts
            ' with s=. For example, a token s=1920x1080 adds 1920x1080. The same size can appear
            ' on several lines, and the Contains check keeps a single entry.
            If resolution.Length > 8 Then
                If resolution(8).Contains("s=") Then
                    resolution(8) = resolution(8).Replace("s=", "")
                    If Not cbxResolutions.Items.Contains(resolution(8)) Then
                        cbxResolutions.Items.Add(resolution(8))
                    End If
                End If
            End If
        Next

        If cbxResolutions.Items.Count <> 0 Then
            cbxResolutions.SelectedIndex = 0
        End If

        ' Standard error was read to its end first, so ffplay has finished writing and this wait
        ' returns once the process exits.
        ffProcess.WaitForExit()

        ffProcess.Close()
    End Sub

    ''' <summary>
    ''' The target box is passed in, so slot 1 and slot 2 share this parser; ByRef has no effect
    ''' here, because ComboBox is already a reference.
    ''' </summary>
    Private Sub ListResolutions(videoDeviceName As String, ByRef cbxResolutions As ComboBox)
        Dim ffplayPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffplay.exe")
        Dim arguments = String.Format("-f dshow -list_options 1 -i video=""{0}""", videoDeviceName)
        Dim resolution As String()

        Dim resolutionArray As String()
        Dim mystream As System.IO.StreamReader
        Dim myStreamoutput As String

        ' Needed to create again the process in the sub ListResolutions
        ffProcessInfo = New Process

        ffProcessInfo = New Process
        ffProcessInfo.StartInfo.FileName = ffplayPath
        ffProcessInfo.StartInfo.Arguments = arguments
        ffProcessInfo.StartInfo.UseShellExecute = False
        ffProcessInfo.StartInfo.RedirectStandardOutput = True
        ffProcessInfo.StartInfo.RedirectStandardError = True
        ffProcessInfo.StartInfo.CreateNoWindow = True
        ffProcessInfo.Start()
        ffProcessInfo.BeginOutputReadLine()

        mystream = ffProcessInfo.StandardError()
        myStreamoutput = mystream.ReadToEnd

        ' Resolution lines are split using vbCrLf
        resolutionArray = myStreamoutput.Split(vbCrLf)

        ' The box is cleared only after ffplay's output has been read, so its old items stay
        ' visible while ffplay runs.
        cbxResolutions.Items.Clear()

        For Each strResolution In resolutionArray
            resolution = strResolution.Split(" ")

            If resolution.Length > 8 Then
                If resolution(8).Contains("s=") Then
                    resolution(8) = resolution(8).Replace("s=", "")
                    If Not cbxResolutions.Items.Contains(resolution(8)) Then
                        cbxResolutions.Items.Add(resolution(8))
                    End If
                End If
            End If
        Next

        ' Selecting index 0 raises that box's SelectedIndexChanged, which rebuilds its frame
        ' rates. When no size is found, the box is disabled and the frame-rate box keeps its
        ' previous items.
        If cbxResolutions.Items.Count <> 0 Then
            cbxResolutions.SelectedIndex = 0
            cbxResolutions.Enabled = True
        Else
            cbxResolutions.Enabled = False
        End If

        ffProcessInfo.WaitForExit()

        ffProcessInfo.Close()
    End Sub

    ''' <summary>
    ''' A non-empty device name gets all eight rates, with the last one, 60, selected. The first
    ''' Clear makes an empty name leave a cleared and disabled box.
    ''' </summary>
    Private Sub ListFrameRates(videoDeviceName As String, ByRef cbxFrameRate As ComboBox)
        cbxFrameRate.Items.Clear()

        If Not videoDeviceName = "" Then
            cbxFrameRate.Items.Clear()
            cbxFrameRate.Items.Add("23.98")
            cbxFrameRate.Items.Add("24")
            cbxFrameRate.Items.Add("25")
            cbxFrameRate.Items.Add("29.97")
            cbxFrameRate.Items.Add("30")
            cbxFrameRate.Items.Add("50")
            cbxFrameRate.Items.Add("59.94")
            cbxFrameRate.Items.Add("60")

            If cbxFrameRate.Items.Count <> 0 Then
                cbxFrameRate.SelectedIndex = cbxFrameRate.Items.Count - 1
            End If

            cbxFrameRate.Enabled = True

        Else
            cbxFrameRate.Enabled = False
        End If
    End Sub

    Private Sub cbxVideoDevices_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxVideoDevices.SelectedIndexChanged
        ListResolutions(cbxVideoDevices.Text, cbxResolutions)
    End Sub

    ''' <summary>
    ''' Apart from the clocks, the polling below is what returns a slot to idle when its preview
    ''' window is closed or its recording ends without Stop.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If stopWatch.IsRunning Then
            lblRecording.Text = "Recording..."
            ' Each field is padded to two digits, so 1 h 5 min 9 s shows as Elapsed : 01:05:09.
            ' Hours is the hour component only, so whole days do not appear.
            lblTime.Text = String.Format("Elapsed : {0:0#}:{1:0#}:{2:0#}", stopWatch.Elapsed.Hours, stopWatch.Elapsed.Minutes, stopWatch.Elapsed.Seconds)
        End If

        If stopWatch2.IsRunning Then
            lblRecording2.Text = "Recording..."
            lblTime2.Text = String.Format("Elapsed : {0:0#}:{1:0#}:{2:0#}", stopWatch2.Elapsed.Hours, stopWatch2.Elapsed.Minutes, stopWatch2.Elapsed.Seconds)
        End If

        ' Play is disabled only while slot 1 has a process, so HasExited is read only then. When
        ' the process ends by itself, for instance when the preview window is closed or a recording
        ' loses its device, the slot goes through its Stop path and the buttons are reset. A
        ' recording's writer is dropped first, as its pipe has no reader left.
        If Not btnPlay.Enabled Then
            If ffProcess IsNot Nothing AndAlso ffProcess.HasExited Then
                myStreamWriter = Nothing
                btnStop_Click(btnStop, EventArgs.Empty)
            End If
        End If

        If Not btnPlay2.Enabled Then
            If ffProcess2 IsNot Nothing AndAlso ffProcess2.HasExited Then
                myStreamWriter2 = Nothing
                btnStop2_Click(btnStop2, EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The allowed rates depend on the resolution text: 4096x2160 gets two, 3840x2160 gets five,
    ''' and any other size gets all eight. The last, highest rate is selected; for example,
    ''' 3840x2160 selects 30. Contains matches the size anywhere in the text.
    ''' </summary>
    Private Sub cbxResolutions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxResolutions.SelectedIndexChanged
        cbxFrameRate.Items.Clear()

        If cbxResolutions.Text.Contains("4096x2160") Then
            cbxFrameRate.Items.Add("23.98")
            cbxFrameRate.Items.Add("24")

        ElseIf cbxResolutions.Text.Contains("3840x2160") Then
            cbxFrameRate.Items.Add("23.98")
            cbxFrameRate.Items.Add("24")
            cbxFrameRate.Items.Add("25")
            cbxFrameRate.Items.Add("29.97")
            cbxFrameRate.Items.Add("30")
        Else
            cbxFrameRate.Items.Add("23.98")
            cbxFrameRate.Items.Add("24")
            cbxFrameRate.Items.Add("25")
            cbxFrameRate.Items.Add("29.97")
            cbxFrameRate.Items.Add("30")
            cbxFrameRate.Items.Add("50")
            cbxFrameRate.Items.Add("59.94")
            cbxFrameRate.Items.Add("60")
        End If

        If cbxFrameRate.Items.Count <> 0 Then
            cbxFrameRate.SelectedIndex = cbxFrameRate.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Closing the form raises FormClosing, so as when the window is closed, CloseProcess is run
    ''' for both slots.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close() ' End the app
    End Sub

    ''' <summary>
    ''' The message shows the assembly name and Major.Minor.Build, a second line from the first
    ''' String.Format, and the FFmpeg notice, separated by vbCrLf.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim message As String

        message = My.Application.Info.AssemblyName + String.Format(" {0}.{1}.{2}{3}SYRILIA INC.", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, vbCrLf)

        message = message + vbCrLf + "This program uses the FFmpeg library in order to preview and record."

        MessageBox.Show(message, "About", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Slot 2's device list is filled only when two or more devices were found, so this fires only
    ''' in that case or when the user picks a device.
    ''' </summary>
    Private Sub cbxVideoDevices2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxVideoDevices2.SelectedIndexChanged
        ListResolutions(cbxVideoDevices2.Text, cbxResolutions2)
    End Sub

    ''' <summary>
    ''' Mirrors btnPlay_Click, using slot 2's boxes and ffProcess2; the window title tells the two
    ''' preview windows apart.
    ''' </summary>
    Private Sub btnPlay2_Click(sender As Object, e As EventArgs) Handles btnPlay2.Click
        If cbxVideoDevices2.Text = "" Then
            MsgBox("Please select a video and an audio device.")
            Exit Sub

        End If

        If cbxResolutions2.Text = "" Or cbxFrameRate2.Text = "" Then
            MsgBox("Please select a resolution and a frame rate.")
            Exit Sub
        End If

        lblStatus.Text = "Streaming"
        Dim ffplayPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffplay.exe")
        Dim arguments = String.Format("-f dshow -rtbufsize 1500M -video_size {0} -framerate {1} -i video=""{2}"" -window_title ""Video #2 : Press F key for fullscreen""", cbxResolutions2.Text, cbxFrameRate2.Text, cbxVideoDevices2.Text)

        ffProcess2 = New Process

        ffProcess2.StartInfo.FileName = ffplayPath
        ffProcess2.StartInfo.Arguments = arguments
        ffProcess2.StartInfo.UseShellExecute = False
        ffProcess2.StartInfo.CreateNoWindow = True
        ffProcess2.Start()

        lblRecording2.Text = "Playing..."
        lblTime2.Text = ""

        btnStop2.Enabled = True
        btnPlay2.Enabled = False
        btnRecord2.Enabled = False
        ' Refresh is shared by both slots; each slot disables it when it starts and enables it
        ' when it stops.
        btnRefresh.Enabled = False
    End Sub

    ''' <summary>
    ''' Mirrors btnStop_Click for slot 2; CloseProcess(2) either sends "q" to the recording or kills
    ''' the preview.
    ''' </summary>
    Private Sub btnStop2_Click(sender As Object, e As EventArgs) Handles btnStop2.Click
        CloseProcess(2)
        stopWatch2.Stop()
        stopWatch2.Reset()

        lblStatus.Text = ""
        lblRecording2.Text = "Stopped."

        btnPlay2.Enabled = True
        btnRecord2.Enabled = True
        btnStop2.Enabled = False
        btnRefresh.Enabled = True
    End Sub

    ''' <summary>
    ''' Same frame-rate rules as slot 1, applied to cbxFrameRate2; the highest allowed rate ends up
    ''' selected.
    ''' </summary>
    Private Sub cbxResolutions2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxResolutions2.SelectedIndexChanged
        cbxFrameRate2.Items.Clear()

        If cbxResolutions2.Text.Contains("4096x2160") Then
            cbxFrameRate2.Items.Add("23.98")
            cbxFrameRate2.Items.Add("24")

        ElseIf cbxResolutions2.Text.Contains("3840x2160") Then
            cbxFrameRate2.Items.Add("23.98")
            cbxFrameRate2.Items.Add("24")
            cbxFrameRate2.Items.Add("25")
            cbxFrameRate2.Items.Add("29.97")
            cbxFrameRate2.Items.Add("30")
        Else
            cbxFrameRate2.Items.Add("23.98")
            cbxFrameRate2.Items.Add("24")
            cbxFrameRate2.Items.Add("25")
            cbxFrameRate2.Items.Add("29.97")
            cbxFrameRate2.Items.Add("30")
            cbxFrameRate2.Items.Add("50")
            cbxFrameRate2.Items.Add("59.94")
            cbxFrameRate2.Items.Add("60")
        End If

        If cbxFrameRate2.Items.Count <> 0 Then
            cbxFrameRate2.SelectedIndex = cbxFrameRate2.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Mirrors btnRecord_Click with slot 2's fields and stopwatch.
    ''' </summary>
    Private Sub btnRecord2_Click(sender As Object, e As EventArgs) Handles btnRecord2.Click
        Dim saveFileDialog1 As New SaveFileDialog
        Dim path As String

        If cbxVideoDevices2.Text = "" Then
            MsgBox("Please select a video and an audio device.")
            Exit Sub
        End If

        If cbxResolutions2.Text = "" Or cbxFrameRate2.Text = "" Then
            MsgBox("Please select a resolution and a frame rate.")
            Exit Sub
        End If

        saveFileDialog1.Title = "Choose path of the saved video"
        saveFileDialog1.Filter = "(*.avi)|*.avi"
        saveFileDialog1.RestoreDirectory = True

        If saveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            path = saveFileDialog1.FileName
        Else
            Exit Sub
        End If

        Dim ffmpegPath As String = String.Format("{0}\{1}", Directory.GetCurrentDirectory(), "ffmpeg.exe")
        ' The audio name comes from cbxAudioDevices2, which ListDevices fills only when at least
        ' two audio devices were listed.
        Dim arguments = String.Format("-f dshow -rtbufsize 1500M -video_size {0} -framerate {1} -i video=""{2}"":audio=""{3}"" -q 1 ""{4}"" -y", cbxResolutions2.Text, cbxFrameRate2.Text, cbxVideoDevices2.Text, cbxAudioDevices2.Text.Replace("""", "").TrimEnd("\"c), path)

        ffProcess2 = New Process

        ffProcess2.StartInfo.FileName = ffmpegPath
        ffProcess2.StartInfo.Arguments = arguments
        ffProcess2.StartInfo.UseShellExecute = False
        ffProcess2.StartInfo.CreateNoWindow = True
        ffProcess2.StartInfo.RedirectStandardInput = True
        ffProcess2.Start()

        ' As in slot 1, this writer marks slot 2 as recording and carries the "q" that
        ' CloseProcess(2) sends.
        myStreamWriter2 = ffProcess2.StandardInput

        btnStop2.Enabled = True
        btnPlay2.Enabled = False
        btnRecord2.Enabled = False
        btnRefresh.Enabled = False

        lblStatus.Text = String.Format("Recording video to ""{0}""", path)

        ' Starts slot 2's clock; Timer1_Tick shows it in lblTime2 until btnStop2_Click resets it.
        stopWatch2.Start()
    End Sub
End Class
