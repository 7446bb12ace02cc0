' Stand-in for kernel32's CreateFile on HID device paths: a path of a simulated unit opens a
' handle that Mono's FileStream accepts. A read/write handle is backed by a report file to which
' the caller's FileStream writes its output reports; the unit answers them in
' Hid.GetInputReportViaControlTransfer. Any other path gives an invalid handle.
Partial Public Class FileIO
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As SafeFileHandle
        Dim unit As SimulatedUnit = SimulatedUnit.Running().Find(Function(u) String.Compare(u.HidPath, lpFileName, True) = 0)
        If unit Is Nothing Then Return New SafeFileHandle(New IntPtr(-1), True)
        Return HidConnection.Open(unit, (dwDesiredAccess And (GENERIC_READ Or GENERIC_WRITE)) <> 0)
    End Function
End Class

''' <summary>
''' An open handle on a simulated unit, and the output reports written to it.
''' </summary>
Friend Class HidConnection
    Public Const REPORT_LENGTH As Integer = HIDCommand.MAX_COMMAND_LENGTH + 1
    Private Shared ReadOnly Connections As New Dictionary(Of IntPtr, HidConnection)
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "hid-standin-" & Process.GetCurrentProcess().Id)
    Private Shared Counter As Integer

    Public Serial As String
    Public ReportFile As String
    Public ReadOffset As Long
    Public LastAnswer() As Byte

    Public Shared Function Open(ByVal unit As SimulatedUnit, ByVal readWrite As Boolean) As SafeFileHandle
        Dim connection As New HidConnection With {.Serial = unit.Serial, .LastAnswer = New Byte(HIDCommand.MAX_COMMAND_LENGTH - 1) {}}
        Dim stream As FileStream
        If readWrite Then
            Directory.CreateDirectory(Folder)
            connection.ReportFile = Path.Combine(Folder, Threading.Interlocked.Increment(Counter) & ".reports")
            stream = New FileStream(connection.ReportFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Else
            stream = New FileStream("/dev/null", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        End If
        ' The handle belongs to the caller from here on: this stream must never close it.
        Dim handle As SafeFileHandle = stream.SafeFileHandle
        GC.SuppressFinalize(stream)
        SyncLock Connections
            Connections(handle.DangerousGetHandle()) = connection
        End SyncLock
        Return handle
    End Function

    ''' <summary>The connection of an open handle, Nothing for any other handle.</summary>
    Public Shared Function Find(ByVal handle As SafeFileHandle) As HidConnection
        If handle Is Nothing OrElse handle.IsInvalid OrElse handle.IsClosed Then Return Nothing
        SyncLock Connections
            Dim connection As HidConnection = Nothing
            Connections.TryGetValue(handle.DangerousGetHandle(), connection)
            Return connection
        End SyncLock
    End Function

    ''' <summary>The unit, while the units file still has it running.</summary>
    Public ReadOnly Property Unit As SimulatedUnit
        Get
            Return SimulatedUnit.Running().Find(Function(u) u.Serial = Serial)
        End Get
    End Property

    ''' <summary>The output reports written since the last call, each less its report ID.</summary>
    Public Function PendingReports() As List(Of Byte())
        Dim reports As New List(Of Byte())
        If ReportFile Is Nothing Then Return reports
        Using reader As New FileStream(ReportFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            reader.Position = ReadOffset
            Dim report(REPORT_LENGTH - 1) As Byte
            Do While reader.Length - reader.Position >= REPORT_LENGTH
                reader.Read(report, 0, REPORT_LENGTH)
                Dim command(REPORT_LENGTH - 2) As Byte
                Array.Copy(report, 1, command, 0, command.Length)
                reports.Add(command)
            Loop
            ReadOffset = reader.Position
        End Using
        Return reports
    End Function

    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                            Try
                                                                If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
                                                            Catch ex As Exception
                                                            End Try
                                                        End Sub
    End Sub
End Class
