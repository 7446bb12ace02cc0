Namespace BaseUtility

    ''' <summary>
    ''' Pauses the calling thread.
    ''' </summary>
    Public Class Time
        Public Shared Sub Wait(ByVal Milliseconds As Integer)
            System.Threading.Thread.Sleep(Milliseconds)
        End Sub
    End Class

End Namespace
