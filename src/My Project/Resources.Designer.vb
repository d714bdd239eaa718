Namespace My.Resources
    Friend Module Resources
        Private ReadOnly resourceMan As New Global.System.Resources.ResourceManager("SelviMex.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property PE_logo_hires_transparent() As System.Drawing.Bitmap
            Get
                Return CType(resourceMan.GetObject("PE_logo_hires_transparent"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
