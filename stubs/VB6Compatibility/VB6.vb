' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6), which is
' not to be had on these machines. Only the members that AFPexplorer calls: twip/pixel conversion
' at the screen's DPI (1440 twips to the inch) and the left mouse button constant.
Imports System.Drawing

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Enum MouseButtonConstants
        LeftButton = 1
    End Enum

    Public Module Support

        Private Const TwipsPerInch As Double = 1440

        Private Function ScreenDpi(horizontal As Boolean) As Double
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return If(horizontal, g.DpiX, g.DpiY)
            End Using
        End Function

        Public Function PixelsToTwipsX(x As Double) As Double
            Return x * TwipsPerInch / ScreenDpi(True)
        End Function

        Public Function PixelsToTwipsY(y As Double) As Double
            Return y * TwipsPerInch / ScreenDpi(False)
        End Function

        Public Function TwipsToPixelsX(x As Double) As Double
            Return x * ScreenDpi(True) / TwipsPerInch
        End Function

        Public Function TwipsToPixelsY(y As Double) As Double
            Return y * ScreenDpi(False) / TwipsPerInch
        End Function

    End Module

End Namespace
