Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project\Resources.resx), read through one ResourceManager.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AFPexplorer.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' A CMYK ICC profile (SWOP press), the default colour space of the CMYK images.
        ''' </summary>
        Friend ReadOnly Property eciCMYK_v2() As Byte()
            Get
                Return CType(ResourceManager.GetObject("eciCMYK_v2", resourceCulture), Byte())
            End Get
        End Property

    End Module

End Namespace
