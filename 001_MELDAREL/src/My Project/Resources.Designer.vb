' The project's own resources (Resources.resx): the images the forms show.
Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Checkmark() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Checkmark"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CloudLogo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CloudLogo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CompanyLogo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CompanyLogo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Waiting() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Waiting"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
