Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("EcUtlHasp.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property L9_base_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("L9_base_32"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
