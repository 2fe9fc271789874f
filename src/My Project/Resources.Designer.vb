Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project\Resources.resx), read through one ResourceManager.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("CheckFolder.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Close_red_16x() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Close_red_16x"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
