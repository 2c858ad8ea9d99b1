Namespace My.Resources

    ''' <summary>
    ''' The program's pictures, read from the embedded Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private _resource_manager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _resource_manager Is Nothing Then
                    _resource_manager = New Global.System.Resources.ResourceManager("QuareTor.Interactive.Resources", GetType(Resources).Assembly)
                End If
                Return _resource_manager
            End Get
        End Property

        Friend ReadOnly Property SplashImage() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SplashImage"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property quaretor_logo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("quaretor_logo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Help() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Help"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
