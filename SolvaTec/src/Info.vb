' Gathers a diagnostic snapshot of the PC and the attached capture device, shows it in two list
' views, and lets the user copy it, email it or search for drivers. ShowInfo is the hub: it runs
' the Windows systeminfo command once to learn the architecture, OS and computer make, picks the
' matching devcon executable, then queries devcon through CaptureDos for the device and USB
' details. The general list holds device status and versions, and the detailed list holds
' systeminfo fields and raw devcon output. CreateReport flattens both lists into text. The send,
' copy and driver-search handlers call ShowInfo first if no complete run has happened, because
' they read state it fills.
Imports MelmeTra
Imports System.Net.Mail

Public Class Info

    ''' <summary>
    ''' Return values of GetSyriliaUsbConnection.
    ''' </summary>
    Public Const CONNECTION_USB3 As Integer = 0
    Public Const CONNECTION_USB2 As Integer = 1
    Public Const CONNECTION_UNKNOWN As Integer = 2


    ''' <summary>
    ''' Cleared at the start of ShowInfo and set only after its last row is added, so a run that
    ''' throws midway leaves it False and the next send, copy or search reruns the whole gathering.
    ''' </summary>
    Private InfoTaken As Boolean = False
    Private RenesasChipsetPresent As Boolean = False
    Private IntelChipsetPresent As Boolean = False
    Private ASMediaChipsetPresent As Boolean = False
    Private FrescoChipsetPresent As Boolean = False
    ''' <summary>
    ''' Set by ShowInfo's first systeminfo pass. Every devcon query below reads it, so these helpers
    ''' are only meaningful after that pass.
    ''' </summary>
    Private DevconPath As String

    Private X86System As Boolean = False
    Private Win7OperatingSystem As Boolean = False

    Private ComputerBrand As String
    Private ComputerModel As String


    ''' <summary>
    ''' Runs a console program hidden and returns everything it wrote to standard output, or Nothing
    ''' if starting or reading fails, for example when the executable is missing. Output is read to
    ''' the end before WaitForExit, so a child that fills the pipe buffer can still finish instead
    ''' of blocking. Disposal happens in Finally on both paths.
    ''' </summary>
    Private Function CaptureDos(ByVal Filename As String, Optional ByVal Parms As String = Nothing) As String
        Dim p As New Process
        Dim str As String = Nothing

        Try
            With p
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.UseShellExecute = False
                .StartInfo.CreateNoWindow = True
                .StartInfo.FileName = Filename
                .StartInfo.Arguments = Parms
                .Start()
                str = .StandardOutput.ReadToEnd()
            End With
            p.WaitForExit()

            Return str
        Catch ex As Exception
            Return Nothing
        Finally
            p.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Rebuilds both lists from scratch and sets the status label, cursor and warning flag as it
    ''' goes. DoEvents lets the "please wait" text paint before the slow external commands block the
    ''' UI thread.
    ''' </summary>
    Private Sub ShowInfo()
        Dim key As String = Nothing
        Dim value As String = Nothing
        Dim eItem As Windows.Forms.ListViewItem = Nothing
        Dim oCol As New Dictionary(Of String, String)
        Dim str As String = Nothing
        Dim lines() As String = Nothing
        Dim split() As String = Nothing
        Dim nameSplit() As String = Nothing
        Dim version() As String = Nothing
        Dim count As Integer = 0
        Dim index As Integer = 0
        Dim needToWarnCustomer As Boolean = False
        Dim USBInterface As Integer

        InfoTaken = False

        LstInfoGeneral.Items.Clear()
        LstInfo.Items.Clear()
        Me.Cursor = Cursors.WaitCursor
        lblStatus.ForeColor = Color.Blue
        lblStatus.Text = "Please wait while gathering system information."
        Application.DoEvents()

        str = CaptureDos("systeminfo")

        ' Splitting on CR alone leaves the LF of each CRLF at the start of the next line. The
        ' later TrimStart calls remove it.
        lines = str.Split(vbCr)

        ' Each non-matching line sets the x64 path, and a line reporting an X86-based PC sets the
        ' x86 path and stops. So x64 is the result unless such a line exists.
        For Each line In lines
            If line.Contains("X86-based PC") Then
                X86System = True
                DevconPath = Application.StartupPath & "\devcon\x86\devcon.exe"
                Exit For
            Else
                DevconPath = Application.StartupPath & "\devcon\x64\devcon.exe"
            End If
        Next


        For Each line In lines
            If line.Contains("Windows 7") Then
                Win7OperatingSystem = True
            End If

            If line.Contains("System Manufacturer") Then
                ' The whole value after the colon is kept; "System Model: Alpha 15" gives
                ' "Alpha 15". If several lines match, the last one wins.
                split = line.Split(New Char() {":"c}, 2)
                ComputerBrand = split(split.Length - 1).Trim()
            End If

            If line.Contains("System Model") Then
                split = line.Split(New Char() {":"c}, 2)
                ComputerModel = split(split.Length - 1).Trim()
            End If
        Next

        ' Splits each line at its first colon only. "Host Name:   PC1" gives key "Host Name" and
        ' value "PC1", while a line like "Time: 10:30" keeps "10:30" whole.
        For Each line In lines
            Dim sep As Integer = line.IndexOf(":")
            If sep <> -1 Then
                key = line.Substring(0, sep).TrimStart()
                value = line.Substring(sep + 1).TrimStart()
                ' Lines whose key holds "[" are indented list entries such as numbered processors
                ' or hotfixes, and they are left out of the table.
                If (key.IndexOf("[") = -1) Then
                    Try
                        ' A repeated key makes Add throw, and the empty Catch ignores it. The
                        ' first occurrence of each key is therefore the one displayed.
                        oCol.Add(key, value)
                    Catch ex As Exception
                        ' nothing
                    End Try
                End If
            End If
        Next

        For Each key In oCol.Keys
            eItem = New Windows.Forms.ListViewItem
            eItem.Text = key
            eItem.SubItems.Add(oCol(key))
            LstInfo.Items.Add(eItem)
        Next

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "USB 3.0 controllers"
        str = Nothing
        ' The helper fills str through ByRef. It is reset to Nothing first so a failed query
        ' leaves an empty cell rather than the previous row's text.
        GetUsbControllers(str)
        eItem.SubItems.Add(str)
        LstInfo.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "USB 3.0 drivers versions"
        str = Nothing
        GetSyriliaDriversVersion(str)
        eItem.SubItems.Add(str)
        LstInfo.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "Processors"
        str = Nothing
        GetProcessors(str)
        eItem.SubItems.Add(str)
        LstInfo.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "Date"
        eItem.SubItems.Add(DateTime.Now.ToString())
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "Device enumerated"
        If IsDeviceEnumerated() Then
            eItem.SubItems.Add("Yes")
        Else
            eItem.SubItems.Add("No")
            eItem.ForeColor = Color.Red
            needToWarnCustomer = True
        End If
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "Product"
        eItem.SubItems.Add(FrmMain.lblProduct.Text)
        LstInfoGeneral.Items.Add(eItem)

        ' Queried once and compared against the three public constants. Only a USB 3 result goes
        ' on to check the audio and HID functions, since the other two cases already mark the row
        ' red and raise the warning.
        USBInterface = GetSyriliaUsbConnection()

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA Device USB Connection"
        If USBInterface = CONNECTION_USB3 Then ' using usb 3
            eItem.SubItems.Add("USB 3.0")
            LstInfoGeneral.Items.Add(eItem)

            eItem = New Windows.Forms.ListViewItem
            eItem.Text = "SYRILIA Audio device available"
            If IsAudioDeviceAvailable() Then
                eItem.SubItems.Add("Yes")
            Else
                eItem.SubItems.Add("No")
                eItem.ForeColor = Color.Red
                needToWarnCustomer = True
            End If
            LstInfoGeneral.Items.Add(eItem)

            eItem = New Windows.Forms.ListViewItem
            eItem.Text = "SYRILIA HID device available"
            If IsHIDDeviceAvailable() Then
                eItem.SubItems.Add("Yes")
            Else
                eItem.SubItems.Add("No")
                eItem.ForeColor = Color.Red
                needToWarnCustomer = True
            End If
            LstInfoGeneral.Items.Add(eItem)
        ElseIf USBInterface = CONNECTION_USB2 Then ' using usb 2
            eItem.SubItems.Add("USB 2.0 - You must connect the device in a USB 3.0 port!")
            eItem.ForeColor = Color.Red
            needToWarnCustomer = True
            LstInfoGeneral.Items.Add(eItem)
        ElseIf USBInterface = CONNECTION_UNKNOWN Then
            eItem.SubItems.Add("Not connected or unknown connection")
            eItem.ForeColor = Color.Red
            needToWarnCustomer = True
            LstInfoGeneral.Items.Add(eItem)
        End If

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA Device in bootloader"
        If IsDeviceInBootloader() Then
            eItem.SubItems.Add("Yes")
            eItem.ForeColor = Color.Red
            needToWarnCustomer = True
        Else
            eItem.SubItems.Add("No")
        End If
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA USB 3.0 Controller Version"
        eItem.SubItems.Add(FrmMain.lblFX3Version.Text)
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA Video Processor Version"
        eItem.SubItems.Add(FrmMain.lblFPGAVersion.Text)
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA EDID Version"
        eItem.SubItems.Add(FrmMain.lblEDIDVersion.Text)
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA device detected"
        eItem.SubItems.Add(FrmMain.lblDeviceDetected.Text)
        LstInfoGeneral.Items.Add(eItem)

        eItem = New Windows.Forms.ListViewItem
        eItem.Text = "SYRILIA Video input resolution"
        eItem.SubItems.Add(FrmMain.lblVideoInputDetection.Text)
        LstInfoGeneral.Items.Add(eItem)

        ' count must start at 0 because the helper adds to it. The returned arrays may be longer
        ' than count, so only indexes below count are shown.
        GetUsbControllerNameAndVersion(nameSplit, version, count)

        For index = 0 To count - 1
            eItem = New Windows.Forms.ListViewItem
            eItem.Text = String.Format("USB 3.0 controller #{0}", index)
            eItem.SubItems.Add(nameSplit(index))
            LstInfoGeneral.Items.Add(eItem)

            eItem = New Windows.Forms.ListViewItem
            eItem.Text = String.Format("USB 3.0 controller driver version #{0}", index)
            eItem.SubItems.Add(version(index))
            LstInfoGeneral.Items.Add(eItem)
        Next index


        lblStatus.ForeColor = Color.Black
        lblStatus.Text = "Finished"
        Me.Cursor = Cursors.Hand
        InfoTaken = True

        ' Only the Windows 7 branch points at the manufacturer, using the brand and model parsed
        ' from systeminfo. Every other OS gets the update notice.
        If needToWarnCustomer Then
            If Not Win7OperatingSystem Then
                MsgBox("Notice : In order to have the latest USB 3.0 driver, your Windows installation must be up-to-date!")
            Else
                MsgBox(String.Format("Notice : In order to have the latest USB 3.0 driver, visit your computer manufacturer website! Your computer brand is {0} and your model is {1}", ComputerBrand, ComputerModel))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends to the caller's string rather than replacing it. Each row becomes "label :
    ''' value" followed by CR, general section first. The index i walks alongside the For Each, and
    ''' SubItems(1) relies on ShowInfo giving every row exactly one value cell. On an exception the
    ''' text built so far is kept and the message is shown.
    ''' </summary>
    Private Sub CreateReport(ByRef str As String)
        Dim i As Integer
        Try
            i = 0
            str &= "---------------------- GENERAL INFORMATION ----------------------"
            str &= vbCr
            For Each items In LstInfoGeneral.Items
                str &= LstInfoGeneral.Items(i).Text & " : "
                str &= "     " & LstInfoGeneral.Items(i).SubItems(1).Text
                str &= vbCr
                i = i + 1
            Next
            str &= vbCr
            str &= "--------------------- DETAILED INFORMATION ----------------------"
            str &= vbCr
            i = 0
            For Each items In LstInfo.Items
                str &= LstInfo.Items(i).Text & " : "
                str &= "     " & LstInfo.Items(i).SubItems(1).Text
                str &= vbCr
                i = i + 1
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub cmdShowInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdShowInfo.Click
        ShowInfo()
    End Sub

    Private Sub Info_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblStatus.Text = Nothing
        Me.Text = My.Application.Info.AssemblyName & String.Format(" (Version {0}.{1}.{2})", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
        ' Centers on the primary screen. The division yields a Double that is converted to Integer
        ' on assignment: a 1920-wide screen and an 801-wide form give 559.5, which rounds to 560.
        Me.Location = New Point((Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2, (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2)
    End Sub
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
    Private Sub Info_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' A width of -2 sizes the column to its header, and for the last column it stretches to
        ' fill the remaining width. Running it on every resize keeps the value column flush with
        ' the form edge.
        LstInfo.Columns(1).Width = -2
        LstInfoGeneral.Columns(1).Width = -2
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Try
            If Not InfoTaken Then ShowInfo()

            Dim email As New System.Net.Mail.MailMessage()

            ' Port 587 with EnableSsl upgrades the connection to TLS before the credentials are
            ' sent. The host and password come from application settings.
            Dim SMTP As New SmtpClient(My.Settings.SmtpHost, 587)

            SMTP.UseDefaultCredentials = False
            SMTP.Credentials = New System.Net.NetworkCredential("sender@mail.example", My.Settings.SmtpPassword)
            SMTP.EnableSsl = True
            SMTP.DeliveryMethod = SmtpDeliveryMethod.Network


            email = New System.Net.Mail.MailMessage()
            email.From = New System.Net.Mail.MailAddress("sender@mail.example")
            email.To.Add("support@vendor.example")
            ' The subject uses the value cell of the first detailed row, which is the first
            ' systeminfo field kept by ShowInfo. LstInfo must therefore hold at least one row
            ' here.
            email.Subject = "System Information of " & LstInfo.Items(0).SubItems(1).Text

            ' Body is a property passed ByRef. VB passes a temporary copy and writes the appended
            ' report back into Body when CreateReport returns.
            CreateReport(email.Body)

            ' Send Notifications on failure of email
            email.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.OnFailure

            ' Its a good practice to enclose mail sending statement in try catch block
            SMTP.Send(email)
            MsgBox("Email sent successfully!")

        Catch ex As Exception
            ' Any failure, from settings through Send, ends up here, and the exception text is
            ' shown with a network hint appended.
            MsgBox(ex.Message + " Check your firewall or antivirus protection!")
        End Try
    End Sub

    ''' <summary>
    ''' Fills controllers and versions from devcon's driver nodes, one entry per line containing
    ''' "USB 3.0". numOfControllers is added to, not reset, so callers must pass 0. Only the first
    ''' numOfControllers entries are meaningful. On error a message is shown and the ByRef outputs
    ''' hold the entries counted before it.
    ''' </summary>
    Private Sub GetUsbControllerNameAndVersion(ByRef controllers() As String, ByRef versions() As String, ByRef numOfControllers As Integer)
        Dim str As String = Nothing
        Dim index As Integer = 0
        Dim controller(10) As String
        Dim version(10) As String
        Dim lines() As String
        Dim parts() As String

        Try
            ' Only driver nodes of PCI devices are listed. Controller entries are recognised
            ' purely by "USB 3.0" appearing in the line text.
            str = CaptureDos(DevconPath, "drivernodes *pci*")

            lines = str.Split(vbCr)

            For index = 0 To lines.Length - 1
                If lines(index).Contains("USB 3.0") Then
                    parts = lines(index).Split(":")
                    ' The name is the text after the first colon, minus the one character that
                    ' follows it, normally the space after the colon.
                    controller(numOfControllers) = parts(1).Remove(0, 1)

                    ' The version is taken positionally: eight lines below the match, the eighth
                    ' space-separated token. Consecutive spaces yield empty tokens, so the count
                    ' depends on devcon's exact indentation.
                    parts = lines(index + 8).Split(" ")
                    version(numOfControllers) = parts(7)
                    numOfControllers = numOfControllers + 1
                    index = index + 11
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Assigned in Finally so callers receive the arrays and the count reached so far, even
            ' after an exception.
            controllers = controller
            versions = version
        End Try

    End Sub

    ''' <summary>
    ''' Stores devcon's raw list of USB-class devices for display. On failure str keeps its earlier
    ''' value or becomes Nothing from CaptureDos.
    ''' </summary>
    Private Sub GetUsbControllers(ByRef str As String)

        Try
            str = CaptureDos(DevconPath, "listclass usb")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub GetSyriliaDriversVersion(ByRef str As String)

        Try
            ' Lists driver nodes for USB devices whose hardware ID matches the vid_2997 pattern,
            ' returned as unparsed text.
            str = CaptureDos(DevconPath, "drivernodes *usb\vid_2997*")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub GetProcessors(ByRef str As String)

        Try
            ' Raw devcon listing of the Processor device class, one line per logical processor
            ' entry.
            str = CaptureDos(DevconPath, "listclass Processor")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub CopyToClipboard()
        Dim str As String = Nothing

        Try
            ' Guarantees the lists are populated before the report is built from them. Errors from
            ' gathering, building or the clipboard all surface as one message box.
            If Not InfoTaken Then ShowInfo()
            CreateReport(str)
            Clipboard.SetText(str)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        CopyToClipboard()
    End Sub

    ''' <summary>
    ''' True when any line from devcon's Image class listing contains "SYRILIA". On error a message
    ''' is shown and Nothing converts to False.
    ''' </summary>
    Private Function IsDeviceEnumerated() As Boolean
        Dim strSplitted() As String
        Dim str As String
        Dim isEnumerated As Boolean = False

        Try
            str = CaptureDos(DevconPath, "listclass Image")
            strSplitted = str.Split(vbCr)
            For Each item In strSplitted
                If item.Contains("SYRILIA") Then
                    isEnumerated = True
                    Exit For
                End If
            Next

            ' Nothing in the Catch converts to False for a Boolean function.
            Return isEnumerated
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when any line of devcon's MEDIA class listing contains the device name. On error a
    ''' message is shown and the Nothing return converts to False.
    ''' </summary>
    Private Function IsAudioDeviceAvailable() As Boolean
        Dim strSplitted() As String
        Dim str As String
        Dim isAudioAvail As Boolean = False

        Try
            str = CaptureDos(DevconPath, "listclass MEDIA")
            strSplitted = str.Split(vbCr)
            For Each item In strSplitted
                If item.Contains("SYRILIA") Then
                    isAudioAvail = True
                    Exit For
                End If
            Next

            Return isAudioAvail
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Detects the device by the text "USB BootLoader" in the USB class listing rather than by its
    ''' normal name. ShowInfo reports True as a red, warning-raising row.
    ''' </summary>
    Private Function IsDeviceInBootloader() As Boolean
        Dim strSplitted() As String
        Dim str As String
        Dim isInBootLoader As Boolean = False

        Try
            str = CaptureDos(DevconPath, "listclass usb")
            strSplitted = str.Split(vbCr)
            For Each item In strSplitted
                If item.Contains("USB BootLoader") Then
                    isInBootLoader = True
                    Exit For
                End If
            Next

            Return isInBootLoader
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks for the vendor ID in HID class lines, not the "SYRILIA" name. On error it returns
    ''' False.
    ''' </summary>
    Private Function IsHIDDeviceAvailable() As Boolean
        Dim strSplitted() As String
        Dim str As String
        Dim isAHIDAvail As Boolean = False

        Try
            str = CaptureDos(DevconPath, "listclass HIDClass")
            strSplitted = str.Split(vbCr)
            For Each item In strSplitted
                If item.Contains("VID_2997") Then
                    isAHIDAvail = True
                    Exit For
                End If
            Next

            Return isAHIDAvail
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts the lines of devcon's find output for the vid_2997 pattern that contain the device
    ''' name. Zero matches give CONNECTION_UNKNOWN, exactly one gives CONNECTION_USB2, and two or
    ''' more give CONNECTION_USB3. A device listing two named functions therefore counts as USB 3.
    ''' </summary>
    Private Function GetSyriliaUsbConnection() As Integer
        Dim strSplitted() As String
        Dim str As String
        Dim count As Integer = 0

        Try
            str = CaptureDos(DevconPath, "find *vid_2997*")
            strSplitted = str.Split(vbCr)


            For Each item In strSplitted
                If item.Contains("SYRILIA") Then
                    count = count + 1
                End If
            Next

            If count = 0 Then ' no syrilia device found, connected or not
                Return CONNECTION_UNKNOWN
            ElseIf count = 1 Then ' one syrilia device attached throuh usb2
                Return CONNECTION_USB2
            Else ' syrilia device is attached in usb3
                Return CONNECTION_USB3
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Reached only when an exception skipped the returns inside the Try, so failures report an
        ' unknown connection.
        Return CONNECTION_UNKNOWN
    End Function


    Private Sub btnFindDrivers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFindDrivers.Click
        Try
            ' ShowInfo supplies ComputerBrand and ComputerModel, which are otherwise unset.
            If Not InfoTaken Then ShowInfo()

            Dim computerMode As String

            If Win7OperatingSystem Then
                computerMode = "Windows 7"
            Else
                computerMode = "Windows 8"
            End If

            Dim x86 As String

            If X86System Then
                x86 = "x86"
            Else
                x86 = "x64"
            End If

            ' Brand and model are URL-encoded separately, and UrlEncode turns spaces into "+".
            ' Brand "Acme Corp" with model "X 1" gives the query "Acme+Corp+X+1+drivers+download".
            Dim url As String = "http://www.google.com/search?q=" + System.Net.WebUtility.UrlEncode(ComputerBrand) + "+" + System.Net.WebUtility.UrlEncode(ComputerModel) + "+drivers+download"

            ' On Unix the URL is quoted and handed to xdg-open. Elsewhere Process.Start opens it
            ' with the default browser through the shell.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", """" & url & """") Else Process.Start(url)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
