Imports System.Threading

''' <summary>
''' Runs the program's forms on one thread with its own message loop, as the program does, with
''' the stand-ins in place as the start command puts them. Message boxes are closed as they open
''' and their texts kept in Boxes.
''' </summary>
Public Module Ui
    ''' <summary>
    ''' Found by walking up from the test binaries to the folder that holds stubs/units.py.
    ''' </summary>
    Public ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Naming the folder after the process id keeps concurrent test runs from sharing files.
    ''' </summary>
    Public ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solvatec-tests-" & Process.GetCurrentProcess().Id)).FullName
    ''' <summary>
    ''' Boxes is also the lock for the one-time start in OnUi and for additions from CloseBoxes.
    ''' </summary>
    Public ReadOnly Boxes As New List(Of String)
    Private Host As Form

    Private Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "stubs", "units.py"))
            ' Trailing slashes are removed first, so GetDirectoryName returns the parent:
            ' "/x/bin/" becomes "/x/bin", then "/x".
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    Private Sub Start()
        ' Putting stubs first on the colon-separated PATH makes the commands the program runs
        ' resolve there before the system's.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("SYRILIA_UNITS", Path.Combine(Work, "units.txt"))
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", Path.Combine(Work, "urls.txt"))
        Environment.SetEnvironmentVariable("SMTP_MAILDIR", Path.Combine(Work, "mail"))
        For Each arch In {"x64", "x86"}
            ' Puts devcon.exe links for both architectures under the program's folder, pointing at
            ' the stub; -sf replaces a link left by an earlier run.
            Dim link As String = Path.Combine(Application.StartupPath, "devcon", arch, "devcon.exe")
            Directory.CreateDirectory(Path.GetDirectoryName(link))
            Process.Start("ln", String.Format("-sf {0}/stubs/devcon/devcon.exe {1}", Root, link)).WaitForExit()
        Next
        Dim ready As New ManualResetEvent(False)
        Dim loopThread As New Thread(Sub()
                                         Host = New Form()
                                         ' Reading Handle creates the window handle on this
                                         ' thread, which Invoke needs before any call can be sent
                                         ' here.
                                         Dim handle As IntPtr = Host.Handle
                                         ' This timer ticks on this thread's loop every 100 ms, so
                                         ' boxes opened by code run through OnUi are closed
                                         ' without blocking the test.
                                         Dim closer As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                                         AddHandler closer.Tick, AddressOf CloseBoxes
                                         ' Set only once Host has a handle, so Start returns only
                                         ' when Invoke can be used.
                                         ready.Set()
                                         ' Runs the loop with no main form; the background thread
                                         ' lets the test process end without stopping it.
                                         Application.Run()
                                     End Sub)
        loopThread.IsBackground = True
        ' Forms and the clipboard need a single-threaded apartment.
        loopThread.SetApartmentState(ApartmentState.STA)
        loopThread.Start()
        ready.WaitOne()
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        ' Copies the list first, because closing a form changes OpenForms while it is being
        ' enumerated.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Message boxes are recognised by type name, and their text is read from a private
            ' field by reflection.
            If f.GetType().Name = "MessageBoxForm" Then
                SyncLock Boxes
                    Boxes.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                End SyncLock
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>Runs code on the forms' thread and returns its result.</summary>
    Public Function OnUi(Of T)(code As Func(Of T)) As T
        ' The lock makes the first caller from any thread start the loop exactly once.
        SyncLock Boxes
            If Host Is Nothing Then Start()
        End SyncLock
        ' Invoke blocks until the code has run on Host's thread and hands back its result.
        Return CType(Host.Invoke(code), T)
    End Function

    Public Sub OnUi(code As Action)
        OnUi(Function()
                 code()
                 Return True
             End Function)
    End Sub

    ''' <summary>Waits up to ten seconds for a condition checked on the forms' thread.</summary>
    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        ' 100 checks, 100 ms apart, give the ten seconds.
        For i As Integer = 1 To 100
            If OnUi(condition) Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub SetUnits(ParamArray lines() As String)
        ' Example: SetUnits("serial=A", "serial=B") writes "unit serial=A", a newline, "unit
        ' serial=B", a newline; with no lines the file holds a newline only.
        File.WriteAllText(Path.Combine(Work, "units.txt"), String.Join(vbLf, lines.Select(Function(l) "unit " & l)) & vbLf)
    End Sub

    ''' <summary>The program's main window as it starts: My.Forms' FrmMain, shown.</summary>
    Public Function Main() As SolvaTec.FrmMain
        Return OnUi(Function()
                        ' The default instance stays the same object between calls until it is
                        ' disposed, so tests share this window and its state.
                        Dim f As SolvaTec.FrmMain = SolvaTec.My.MyProject.Forms.FrmMain
                        f.Show()
                        Return f
                    End Function)
    End Function

    ''' <summary>Opens the report window from the main window's button and runs Get Info.</summary>
    Public Function GetInfo() As SolvaTec.Info
        Dim main As SolvaTec.FrmMain = Ui.Main()
        Return OnUi(Function()
                        ' Refreshing first makes the window know the current units before Get Info
                        ' is pressed.
                        main.RefreshDeviceList()
                        main.btnGetInfo.PerformClick()
                        Dim info As SolvaTec.Info = SolvaTec.My.MyProject.Forms.Info
                        ' Cleared after the report window opens but before Show Info, so Boxes
                        ' holds only what the report itself shows.
                        Boxes.Clear()
                        info.cmdShowInfo.PerformClick()
                        Return info
                    End Function)
    End Function

    Public Function Row(list As ListView, item As String) As ListViewItem
        Return OnUi(Function() list.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text = item))
    End Function
End Module
