Namespace My.Resources
    Friend Module updatebins
        Private ReadOnly resourceMan As New Global.System.Resources.ResourceManager("SelviMex.updatebins", GetType(updatebins).Assembly)

        Friend ReadOnly Property application() As Byte()
            Get
                Return CType(resourceMan.GetObject("application"), Byte())
            End Get
        End Property

        Friend ReadOnly Property appd() As Byte()
            Get
                Return CType(resourceMan.GetObject("appd"), Byte())
            End Get
        End Property
    End Module
End Namespace
