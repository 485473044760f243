Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The program's images: blank placeholders for the icons the forms name.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZendaVan.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Globe() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Globe"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property computer1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("computer1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property drive() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("drive"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property admin_deploy_MSI() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("admin_deploy_MSI"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
