Namespace My.Resources
    ' Blank placeholders for the button art (Resources\*.png).
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("TelraRia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property playIcon() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("playIcon"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property recordIcon() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("recordIcon"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reloadIcon() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("reloadIcon"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property stopIcon() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("stopIcon"), Bitmap)
            End Get
        End Property
    End Module
End Namespace
