Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strongly typed access to the project's own resources ("My Project/Resources.resx",
    ''' embedded as NGModLink.Resources.resources).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>The ResourceManager of this module, created on first use.</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("NGModLink.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The culture the look-ups use; Nothing means the current UI culture.</summary>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Save16_16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Save16_16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CloseIcon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CloseIcon", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Settings2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Settings2", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Icon_info() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_info", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property AboutIcon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("AboutIcon", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
