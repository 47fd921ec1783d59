Namespace My.Resources

    ''' <summary>
    ''' The project's images, read from My Project/Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("evroRo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property help() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logo_en() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logo_en"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
