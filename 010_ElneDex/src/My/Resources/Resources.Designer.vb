' The part's My.Resources: the images its controls name (blank placeholders, green and orange dots).
Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ElneDex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Globe() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Globe", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property folder_closed() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("folder_closed", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Users() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Users", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property user() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("user", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property computer() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("computer", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mydocs() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("mydocs", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property desktop() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("desktop", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property drive() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("drive", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property appicns_Windows() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("appicns_Windows", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property appicns_AppleMac() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("appicns_AppleMac", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property appicns_iOS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("appicns_iOS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property appicns_Chrome() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("appicns_Chrome", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointerHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointerHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property view_client() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("view_client", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property greendot() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("greendot", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property orangedot() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("orangedot", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
