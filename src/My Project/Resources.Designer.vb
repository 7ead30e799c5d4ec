Option Strict On
Option Explicit On

Namespace My.Resources

    'A strongly-typed resource class for the program's images.
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("RFID_terminal.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ledCornerGreen() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ledCornerGreen", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ledCornerRed() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ledCornerRed", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ledCornerOrange() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ledCornerOrange", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ledCornerGray() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ledCornerGray", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property green_light() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("green_light", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property red_light() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("red_light", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
