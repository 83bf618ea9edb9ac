' The project's resources: the plug-in's logo, a blank placeholder picture.
Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Pre_Tendered_BCRS_PI.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Pre_Tendered_BCRS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Pre_Tendered_BCRS"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
