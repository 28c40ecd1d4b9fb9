Namespace My.Resources
    ''' <summary>The part's resources (Resources.resx).</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("QIFFile.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property QIFFile() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("QIFFile"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
