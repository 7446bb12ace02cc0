''' <summary>
''' Describes the result of the last Windows API call made on this thread.
''' </summary>
Public Class Debugging
    Public Function ResultOfAPICall(ByVal FunctionName As String) As String
        Dim resultCode As Integer = Marshal.GetLastWin32Error()
        Return FunctionName & vbCrLf & "  Result = " & New System.ComponentModel.Win32Exception(resultCode).Message
    End Function
End Class
