Namespace My.Resources

    ''' <summary>
    ''' The images of Resources.resx: Exit24 (butExit) and update48 (butActualizar).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("BootloaderDC_190iD.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property Exit24() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Exit24", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property update48() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("update48", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
