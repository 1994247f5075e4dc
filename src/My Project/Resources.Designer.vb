Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("JK_ImportVAT_JPK_VAT_XL.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property KONFIGURACJA_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("KONFIGURACJA_16x16"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
