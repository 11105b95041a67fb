Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  The wave editor's images (My/Resources/Resources.resx), read through one resource manager.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZenreNo.Audio.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property add() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property clipboard_add() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("clipboard_add", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property clipboard_delete() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("clipboard_delete", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("delete", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("delete2", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property loudspeaker() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("loudspeaker", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property media_pause() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("media_pause", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property media_play() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("media_play", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property media_stop() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("media_stop", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property oszillograph1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("oszillograph1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save_as() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("save_as", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property toolbar_separator() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("toolbar_separator", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property undo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("undo", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property view_1_1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("view_1_1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zoom_in() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zoom_in", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zoom_out() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zoom_out", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
