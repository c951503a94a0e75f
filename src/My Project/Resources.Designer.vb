Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("SelbeLix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property microphone() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("microphone"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property microphonePaused() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("microphonePaused"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
