Namespace My.Resources
    ''' <summary>
    ''' The program's images, read from Resources.resx.
    ''' </summary>
    Friend Module Resources
        Private _resourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _resourceManager Is Nothing Then
                    _resourceManager = New Global.System.Resources.ResourceManager("vsTelnetClient.Resources", GetType(Resources).Assembly)
                End If
                Return _resourceManager
            End Get
        End Property

        Friend ReadOnly Property _Private() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("_Private"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _Public() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("_Public"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CP30() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("CP30"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Alert06() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("Alert06"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Alert14() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("Alert14"), Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HD32() As Bitmap
            Get
                Return CType(ResourceManager.GetObject("HD32"), Bitmap)
            End Get
        End Property
    End Module
End Namespace
