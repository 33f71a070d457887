Namespace My.Resources
    ''' <summary>The images of the project's Resources.resx, as Visual Studio's generator would give them.</summary>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("IxdeTro.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Main() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Main"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Main_Mid() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Main_Mid"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property C_Main() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("C_Main"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property C_Main_Mid() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("C_Main_Mid"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property 红包3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("红包3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Canc2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Canc2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
