' Shows the property pages of a DirectShow filter or pin in Windows' own property frame
' (OleCreatePropertyFrame, oleaut32), owned by the given control. Windows only.
Public Class PropertyPage
    Implements IDisposable

    Dim _Title As String
    Dim _Pages As ISpecifyPropertyPages

    <DllImport("oleaut32.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
    Private Shared Function OleCreatePropertyFrame(ByVal hwndOwner As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal caption As String, ByVal cObjects As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.IUnknown)> ByVal objects As Object(), ByVal cPages As Integer, ByVal pageClsids As IntPtr, ByVal lcid As Integer, ByVal reserved As Integer, ByVal pvReserved As IntPtr) As Integer
    End Function

    Public Sub New(ByVal title As String, ByVal pages As ISpecifyPropertyPages)
        _Title = title
        _Pages = pages
    End Sub

    ''' <summary>
    ''' Opens the pages modally over owner. Nothing happens when there is no filter or pin.
    ''' </summary>
    Public Sub show(ByVal owner As Control)
        If _Pages Is Nothing Then Return
        Dim pageClsids As DsCAUUID
        DsError.ThrowExceptionForHR(_Pages.GetPages(pageClsids))
        Try
            DsError.ThrowExceptionForHR(OleCreatePropertyFrame(owner.Handle, 0, 0, _Title, 1, New Object() {_Pages}, pageClsids.cElems, pageClsids.pElems, 0, 0, IntPtr.Zero))
        Finally
            Marshal.FreeCoTaskMem(pageClsids.pElems)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the page's reference; the caller still owns the filter or pin.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Pages = Nothing
    End Sub
End Class
