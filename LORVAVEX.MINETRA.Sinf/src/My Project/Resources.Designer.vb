' Stand-in: Sinf's My.Resources (none shipped). Strings come from Resources.resx;
' the images are blank placeholders.
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.Sinf.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property SystemName() As String
            Get
                Return ResourceManager.GetString("SystemName")
            End Get
        End Property
        Friend ReadOnly Property AssemblyName() As String
            Get
                Return ResourceManager.GetString("AssemblyName")
            End Get
        End Property
        Friend ReadOnly Property ParametrosSinf() As String
            Get
                Return ResourceManager.GetString("ParametrosSinf")
            End Get
        End Property

        Private Function Blank(ByVal size As Integer) As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(size, size)
        End Function
        Friend ReadOnly Property Disable() As Global.System.Drawing.Bitmap
            Get
                Return Blank(12)
            End Get
        End Property
        Friend ReadOnly Property Symbol_Check() As Global.System.Drawing.Bitmap
            Get
                Return Blank(12)
            End Get
        End Property
        Friend ReadOnly Property Symbol_Error_3_12x12() As Global.System.Drawing.Bitmap
            Get
                Return Blank(12)
            End Get
        End Property
        Friend ReadOnly Property LogoMinetra() As Global.System.Drawing.Bitmap
            Get
                Return Blank(64)
            End Get
        End Property
        Friend ReadOnly Property LogoMinetra21() As Global.System.Drawing.Bitmap
            Get
                Return Blank(64)
            End Get
        End Property
        Friend ReadOnly Property _new() As Global.System.Drawing.Bitmap
            Get
                Return Blank(24)
            End Get
        End Property
        Friend ReadOnly Property add_24() As Global.System.Drawing.Bitmap
            Get
                Return Blank(24)
            End Get
        End Property
        Friend ReadOnly Property close_24_hot() As Global.System.Drawing.Bitmap
            Get
                Return Blank(24)
            End Get
        End Property
        Friend ReadOnly Property draw_24() As Global.System.Drawing.Bitmap
            Get
                Return Blank(24)
            End Get
        End Property
    End Module
End Namespace
