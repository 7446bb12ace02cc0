''' <summary>
''' Main window that watches for attached SYRILIA devices, keeps one MelmeTra.SYRILIAInfo object
''' while exactly one device is listed, and shows its version and video-input status. Timer1 drives
''' the cycle: each tick rescans the device list, then asks the current object to refresh, and
''' results come back through the OnVersionInfoChanged and OnVideoInfoChanged handlers rather than
''' as return values. SYRILIADeviceInfo and DevicePathNameSelected are the shared state: the object
''' is rebuilt only when the single listed path differs from the stored one, and UpdateConfig then
''' pushes the current checkbox and radio settings into it. Every settings control funnels through
''' UpdateConfig followed by RefreshConfigInfo.
''' </summary>
Public Class FrmMain


    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to whichever instance is assigned here. It is
    ''' Nothing while zero or several devices are listed.
    ''' </summary>
    Private WithEvents SYRILIADeviceInfo As MelmeTra.SYRILIAInfo
    ''' <summary>
    ''' Last path seen when exactly one device was listed. An empty value means no single device is
    ''' selected, so the next single device always counts as new.
    ''' </summary>
    Private DevicePathNameSelected As String = ""
    ''' <summary>
    ''' Cleared at the start of every refresh and set True only when more than one device is listed.
    ''' </summary>
    Private DeviceCBXOn As Boolean = False


    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.AssemblyName + String.Format(" (Version {0}.{1}.{2})", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)

        ' Scans once before the timer starts so the labels are filled as soon as the form opens.
        RefreshDeviceList()
        Timer1.Enabled = True

    End Sub
    Public Sub RefreshDeviceList()
        Try
            Dim devicelist() As String = {""}
            devicelist = MelmeTra.SYRILIADVI_2_USB3.ListSYRILIADevice(False)

            ' Becomes True only when a single listed path differs from the stored one, which gates
            ' building a new device object below.
            Dim newdeviceselected As Boolean = False
            DeviceCBXOn = False

            ' A Nothing result and an empty array both drop the device object and clear the path.
            ' Exit Sub here skips the object-creation step.
            If devicelist Is Nothing Then
                DevicePathNameSelected = ""
                lblDeviceDetected.Text = "No SYRILIA Device Detected!"
                lblProduct.Text = "No SYRILIA Device Detected!"
                chkTechnologyFluid.Enabled = False
                If SYRILIADeviceInfo IsNot Nothing Then
                    SYRILIADeviceInfo.Terminate()
                    SYRILIADeviceInfo = Nothing
                End If
                Exit Sub
            End If

            If devicelist.Length <= 0 Then
                DevicePathNameSelected = ""
                lblDeviceDetected.Text = "No Syrilia Device Detected!"
                lblProduct.Text = "No SYRILIA Device Detected!"
                chkTechnologyFluid.Enabled = False
                If SYRILIADeviceInfo IsNot Nothing Then
                    SYRILIADeviceInfo.Terminate()
                    SYRILIADeviceInfo = Nothing
                End If

            ElseIf devicelist.Length = 1 Then
                ' Example: the stored path is "" and one device appears, so newdeviceselected
                ' becomes True and an object is built. On the next tick the same path gives False,
                ' and the existing object is kept.
                If DevicePathNameSelected <> devicelist(0) Then
                    newdeviceselected = True
                End If
                DevicePathNameSelected = devicelist(0)
                lblDeviceDetected.Text = "Detected!"
                ' The label comes from the first id substring that matches, and any other path is
                ' labelled custom firmware. String.Contains compares ordinally, so case matters.
                If devicelist(0).Contains("vid_2997&pid_0004") Then
                    lblProduct.Text = "4K2USB3"
                ElseIf devicelist(0).Contains("vid_2997&pid_0009") Then
                    lblProduct.Text = "VGA2USB3"
                ElseIf devicelist(0).Contains("vid_2997&pid_000b") Then
                    lblProduct.Text = "SDI2USB3"
                ElseIf devicelist(0).Contains("vid_2997&pid_0001") Then
                    lblProduct.Text = "DVIUSB"
                Else
                    lblProduct.Text = "Custom firmware"
                End If

                chkTechnologyFluid.Enabled = True

            Else
                ' With several devices the object is dropped and the path cleared. If later only
                ' one remains, it differs from "" and gets a fresh object. Timer1_Tick then
                ' disables this checkbox again, because the object is Nothing.
                chkTechnologyFluid.Enabled = True
                If SYRILIADeviceInfo IsNot Nothing Then
                    SYRILIADeviceInfo.Terminate()
                    SYRILIADeviceInfo = Nothing
                End If
                lblDeviceDetected.Text = "More than one Device detected!"
                lblProduct.Text = "More than one Device detected!"
                DeviceCBXOn = True
                DevicePathNameSelected = ""
            End If

            If newdeviceselected = True AndAlso DevicePathNameSelected <> "" Then
                ' Failures while terminating the old object are ignored, so a replacement is still
                ' created.
                Try
                    If SYRILIADeviceInfo IsNot Nothing Then
                        SYRILIADeviceInfo.Terminate()
                        SYRILIADeviceInfo = Nothing
                    End If
                Catch ex As Exception
                End Try
                ' The new object starts from the current UI state because UpdateConfig runs right
                ' after construction. Its errors are swallowed.
                SYRILIADeviceInfo = New MelmeTra.SYRILIAInfo(DevicePathNameSelected)
                Try
                    UpdateConfig()
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            ' Any failure during the scan shows the full exception text, stack trace included.
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies five control states into the device object, does nothing when there is no object, and
    ''' ignores any exception.
    ''' </summary>
    Private Sub UpdateConfig()
        Try
            If SYRILIADeviceInfo IsNot Nothing Then
                SYRILIADeviceInfo.FluidTechnologyEnabled = chkTechnologyFluid.Checked
                SYRILIADeviceInfo.PatternEnabled = cbxPatternEnabled.Checked
                ' Only the 720 radio is read. When the 1080 radio is chosen instead, PatternIs720P
                ' becomes False.
                SYRILIADeviceInfo.PatternIs720P = rbtnPattern720.Checked
                SYRILIADeviceInfo.PatternColorSwap = cbxPatternColorSwapping.Checked
                SYRILIADeviceInfo.PaternRotating = cbxPatternRotating.Checked
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The list refresh comes first so the calls below reach the object for the current device,
        ' or take the no-device branch.
        RefreshDeviceList()
        If SYRILIADeviceInfo Is Nothing Then
            lblFX3Version.Text = "Device Not Detected"
            lblFPGAVersion.Text = "Device Not Detected"
            lblEDIDVersion.Text = "Device Not Detected"
            lblVideoInputDetection.Text = "Device Not Detected"
            chkTechnologyFluid.Enabled = False
        Else
            ' These calls return nothing used here. The labels update when the object raises its
            ' change events.
            SYRILIADeviceInfo.RefreshVersionInfo()
            SYRILIADeviceInfo.RefreshVideoInfo()
        End If
    End Sub

    Private Sub SYRILIADeviceInfo_OnVersionInfoChanged(Sender As Object) Handles SYRILIADeviceInfo.OnVersionInfoChanged
        Try
            If SYRILIADeviceInfo IsNot Nothing Then
                lblFX3Version.Text = SYRILIADeviceInfo.USB3ControllerVersionString
                lblFPGAVersion.Text = SYRILIADeviceInfo.VideoProcessorVersionString
                lblEDIDVersion.Text = SYRILIADeviceInfo.EDIDVersionString
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SYRILIADeviceInfo_OnVideoInfoChanged(Sender As Object) Handles SYRILIADeviceInfo.OnVideoInfoChanged
        Try
            If SYRILIADeviceInfo IsNot Nothing Then
                If SYRILIADeviceInfo.VideoInputDetected = False Then
                    lblVideoInputDetection.Text = "Device Not Detected"
                ElseIf SYRILIADeviceInfo.VideoFormatDetected.Locked = False Then
                    lblVideoInputDetection.Text = "No Video Format Locked"
                ElseIf SYRILIADeviceInfo.VideoFormatDetected.FrameRate > 0 AndAlso SYRILIADeviceInfo.VideoFormatDetected.Height > 0 AndAlso SYRILIADeviceInfo.VideoFormatDetected.Width > 0 Then
                    lblVideoInputDetection.Text = String.Format("{0}x{1}@{2:0.00} fps", SYRILIADeviceInfo.VideoFormatDetected.Width, SYRILIADeviceInfo.VideoFormatDetected.Height, SYRILIADeviceInfo.VideoFormatDetected.FrameRate)
                ElseIf SYRILIADeviceInfo.VideoFormatDetected.Height > 0 AndAlso SYRILIADeviceInfo.VideoFormatDetected.Width > 0 Then
                    lblVideoInputDetection.Text = String.Format("{0}x{1} (frame rate invalid)", SYRILIADeviceInfo.VideoFormatDetected.Width, SYRILIADeviceInfo.VideoFormatDetected.Height)
                Else
                    lblVideoInputDetection.Text = "Video Input is invalid"
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves both the pattern and the fluid-technology checkboxes. Each pushes the
    ''' whole configuration, not just the changed value, then asks the device to refresh its
    ''' configuration.
    ''' </summary>
    Private Sub cbxPatternEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles cbxPatternEnabled.CheckedChanged, chkTechnologyFluid.CheckedChanged
        Try
            UpdateConfig()
            If SYRILIADeviceInfo IsNot Nothing Then
                SYRILIADeviceInfo.RefreshConfigInfo()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Switching between the 1080 and 720 radios raises CheckedChanged on both, so the full
    ''' configuration is pushed twice per switch.
    ''' </summary>
    Private Sub rbtnPattern1080_CheckedChanged(sender As Object, e As EventArgs) Handles rbtnPattern1080.CheckedChanged
        Try
            UpdateConfig()
            If SYRILIADeviceInfo IsNot Nothing Then
                SYRILIADeviceInfo.RefreshConfigInfo()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub rbtnPattern720_CheckedChanged(sender As Object, e As EventArgs) Handles rbtnPattern720.CheckedChanged
        Try
            UpdateConfig()
            If SYRILIADeviceInfo IsNot Nothing Then
                SYRILIADeviceInfo.RefreshConfigInfo()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cbxPatternRotating_CheckedChanged(sender As Object, e As EventArgs) Handles cbxPatternRotating.CheckedChanged
        Try
            UpdateConfig()
            If SYRILIADeviceInfo IsNot Nothing Then
                SYRILIADeviceInfo.RefreshConfigInfo()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cbxPatternColorSwapping_CheckedChanged(sender As Object, e As EventArgs) Handles cbxPatternColorSwapping.CheckedChanged
        Try
            UpdateConfig()
            If SYRILIADeviceInfo IsNot Nothing Then
                SYRILIADeviceInfo.RefreshConfigInfo()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnGetInfo_Click(sender As Object, e As EventArgs) Handles btnGetInfo.Click
        Try
            Info.Show()
        Catch ex As Exception
            ' Unlike RefreshDeviceList, this shows only the exception message.
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
