Namespace My.Resources
    ''' <summary>The project's resources, from Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZipLogs.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ZipIcon() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("ZipIcon"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
