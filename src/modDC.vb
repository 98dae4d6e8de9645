' Collects the Win32 entry points, numeric GDI constants and enums used for drawing to device
' contexts. It also holds a set of shared fields that keep values between calls. Most drawing
' declarations with the "_NoUDT" alias take Byte arrays in place of structures, so callers lay out
' RECT, POINT, SIZE, BITMAPINFO and LOGPALETTE bytes themselves, using the size constants declared
' here. GDI objects made through these functions (DCs, bitmaps, fonts, pens, brushes, palettes)
' are not released by the runtime, so each creation must be paired with DeleteDC or DeleteObject
' after the object has been deselected. The module is Partial, so its private members are visible
' to every part of modDC.
Option Strict On  'ENSURE ALL VARIABLES ARE STRONGLY TYPED

Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Module modDC
    ''' <summary>
    ''' These hdcDraw_Prev fields are module-level. They keep their values for the life of the
    ''' process and are shared by every caller and thread. Until something assigns them they hold
    ''' Nothing, 0, False or IntPtr.Zero.
    ''' </summary>
    Private hdcDraw_PrevBuffer As String
    Private hdcDraw_PrevPrevRunCount As Integer
    Private hdcDraw_PrevCurrRunCount As Integer
    Private hdcDraw_PrevBlackRun As Boolean
    Private hdcDraw_PrevLineHitH As Boolean
    Private hdcDraw_PrevLineHitHnum As Integer
    Private hdcDraw_Prev1Dmode As Boolean
    Private hdcDraw_PrevImgX As Integer
    Private hdcDraw_PrevImgY As Integer
    Private hdcDraw_PrevCrX As Integer
    Private hdcDraw_PrevCrY As Integer
    ''' <summary>
    ''' An IntPtr only stores the handle number. Deleting the DC does not clear it, and Windows may
    ''' give the same value to a later DC.
    ''' </summary>
    Private hdcDraw_PrevDC As IntPtr

    ''' <summary>
    ''' These are SetMapMode values. Under MM_TEXT one logical unit is one device pixel and y grows
    ''' downward, so pixel maths needs no scaling.
    ''' </summary>
    Private Const MM_TEXT As Integer = 1
    Private Const MM_LOMETRIC As Integer = 2
    Private Const MM_HIMETRIC As Integer = 3
    Private Const MM_LOENGLISH As Integer = 4
    Private Const MM_HIENGLISH As Integer = 5
    Private Const MM_TWIPS As Integer = 6
    Private Const MM_ISOTROPIC As Integer = 7
    Private Const MM_ANISOTROPIC As Integer = 8

    ''' <summary>
    ''' These are SetTextAlign flags, combined with Or. TA_LEFT, TA_TOP and TA_NOUPDATECP are zero,
    ''' so they are the defaults and cannot be detected with And. TA_BASELINE (24) contains the
    ''' TA_BOTTOM bit (8), so a test of "align And TA_BOTTOM" is also true for baseline alignment;
    ''' mask with TA_BASELINE before comparing.
    ''' </summary>
    Private Const TA_BASELINE As Integer = 24
    Private Const TA_BOTTOM As Integer = 8
    Private Const TA_CENTER As Integer = 6
    Private Const TA_LEFT As Integer = 0
    Private Const TA_NOUPDATECP As Integer = 0
    Private Const TA_RIGHT As Integer = 2
    Private Const TA_RTLREADING As Integer = 256
    Private Const TA_TOP As Integer = 0
    Private Const TA_UPDATECP As Integer = 1

    ''' <summary>
    ''' These are SetPolyFillMode values. ALTERNATE fills by even-odd crossings, so a
    ''' self-overlapping star gets a hollow centre, while WINDING fills every enclosed area.
    ''' </summary>
    Private Const POLYFILLMODE_ALTERNATE As Integer = 1
    Private Const POLYFILLMODE_WINDING As Integer = 2
    Private Const POLYFILLMODE_LAST As Integer = 2

    ''' <summary>
    ''' These are raster operation codes for BitBlt and StretchBlt. Each is a complete code passed
    ''' unchanged as dwRop; they are not bit flags and must not be combined with Or.
    ''' </summary>
    Private Const SRCCOPY As Integer = &HCC0020
    Private Const SRCPAINT As Integer = &HEE0086
    Private Const SRCAND As Integer = &H8800C6
    Private Const SRCINVERT As Integer = &H660046
    Private Const SRCERASE As Integer = &H440328
    Private Const NOTSRCCOPY As Integer = &H330008
    Private Const NOTSRCERASE As Integer = &H1100A6
    Private Const MERGECOPY As Integer = &HC000CA
    Private Const MERGEPAINT As Integer = &HBB0226
    Private Const PATCOPY As Integer = &HF00021
    Private Const PATPAINT As Integer = &HFB0A09
    Private Const PATINVERT As Integer = &H5A0049
    Private Const DSTINVERT As Integer = &H550009
    Private Const BLACKNESS As Integer = &H42
    Private Const WHITENESS As Integer = &HFF0062

    ''' <summary>
    ''' These are GetCurrentObject types. For example, OBJ_BITMAP returns the bitmap currently
    ''' selected into a memory DC.
    ''' </summary>
    Private Const OBJ_PEN As Integer = 1
    Private Const OBJ_BRUSH As Integer = 2
    Private Const OBJ_DC As Integer = 3
    Private Const OBJ_METADC As Integer = 4
    Private Const OBJ_PAL As Integer = 5
    Private Const OBJ_FONT As Integer = 6
    Private Const OBJ_BITMAP As Integer = 7

    ''' <summary>
    ''' These are SetBkMode values. The BackgroundMode enum below reuses BM_TRANSPARENT, so the two
    ''' cannot drift apart.
    ''' </summary>
    Private Const BM_TRANSPARENT As Integer = 1
    Private Const BM_OPAQUE As Integer = 2
    Private Const BM_BKMODE_LAST As Integer = 2

    ''' <summary>
    ''' Only values 0 to 5 are styles that CreateHatchBrush accepts. HS_SOLID (8) has the same value
    ''' as HatchBrushConstants.HS_SOLID, so the two compare equal once converted to Integer.
    ''' </summary>
    Private Const HS_HORIZONTAL As Integer = 0
    Private Const HS_VERTICAL As Integer = 1
    Private Const HS_FDIAGONAL As Integer = 2
    Private Const HS_BDIAGONAL As Integer = 3
    Private Const HS_CROSS As Integer = 4
    Private Const HS_DIAGCROSS As Integer = 5
    Private Const HS_FDIAGONAL1 As Integer = 6
    Private Const HS_BDIAGONAL1 As Integer = 7
    Private Const HS_SOLID As Integer = 8
    Private Const HS_DENSE1 As Integer = 9
    Private Const HS_DENSE2 As Integer = 10
    Private Const HS_DENSE3 As Integer = 11
    Private Const HS_DENSE4 As Integer = 12
    Private Const HS_DENSE5 As Integer = 13
    Private Const HS_DENSE6 As Integer = 14
    Private Const HS_DENSE7 As Integer = 15
    Private Const HS_DENSE8 As Integer = 16
    Private Const HS_NOSHADE As Integer = 17
    Private Const HS_HALFTONE As Integer = 18
    Private Const HS_SOLIDCLR As Integer = 19
    Private Const HS_DITHEREDCLR As Integer = 20
    Private Const HS_SOLIDTEXTCLR As Integer = 21
    Private Const HS_DITHEREDTEXTCLR As Integer = 22
    Private Const HS_SOLIDBKCLR As Integer = 23
    Private Const HS_DITHEREDBKCLR As Integer = 24
    Private Const HS_API_MAX As Integer = 25

    ''' <summary>
    ''' Pen styles are built for ExtCreatePen as type Or style Or end cap Or join, and the masks
    ''' pull each field back out. For example, PS_GEOMETRIC Or PS_DASH Or PS_ENDCAP_FLAT Or
    ''' PS_JOIN_MITER is &amp;H12201; And PS_STYLE_MASK gives 1 and And PS_ENDCAP_MASK gives
    ''' &amp;H200. Round caps and joins are zero and therefore the default.
    ''' </summary>
    Private Const PS_GEOMETRIC As Integer = &H10000
    Private Const PS_COSMETIC As Integer = &H0
    Private Const PS_SOLID As Integer = &H0
    Private Const PS_DASH As Integer = &H1
    Private Const PS_DOT As Integer = &H2
    Private Const PS_DASHDOT As Integer = &H3
    Private Const PS_DASHDOTDOT As Integer = &H4
    Private Const PS_NULL As Integer = &H5
    Private Const PS_INSIDEFRAME As Integer = &H6
    Private Const PS_USERSTYLE As Integer = &H7
    Private Const PS_ALTERNATE As Integer = &H8
    Private Const PS_STYLE_MASK As Integer = &HF
    Private Const PS_ENDCAP_ROUND As Integer = &H0
    Private Const PS_ENDCAP_SQUARE As Integer = &H100
    Private Const PS_ENDCAP_FLAT As Integer = &H200
    Private Const PS_ENDCAP_MASK As Integer = &HF00
    Private Const PS_JOIN_ROUND As Integer = &H0
    Private Const PS_JOIN_BEVEL As Integer = &H1000
    Private Const PS_JOIN_MITER As Integer = &H2000
    Private Const PS_JOIN_MASK As Integer = &HF000

    ''' <summary>
    ''' These are LOGBRUSH lbStyle values, as used by ExtCreatePen. BS_NULL and BS_HOLLOW are the
    ''' same value.
    ''' </summary>
    Private Const BS_DIBPATTERN As Integer = 5
    Private Const BS_DIBPATTERN8X8 As Integer = 8
    Private Const BS_DIBPATTERNPT As Integer = 6
    Private Const BS_HATCHED As Integer = 2
    Private Const BS_NULL As Integer = 1
    Private Const BS_HOLLOW As Integer = 1
    Private Const BS_PATTERN As Integer = 3
    Private Const BS_PATTERN8X8 As Integer = 7
    Private Const BS_SOLID As Integer = 0

    ''' <summary>
    ''' These are byte sizes of structures held in Byte arrays. A RECT is four little-endian Int32
    ''' values (left, top, right, bottom), so 16 bytes; a POINT is X then Y, so 8 bytes.
    ''' </summary>
    Private Const RECT_UDTsize As Integer = 16
    Private Const POINTAPI_UDTsize As Integer = 8

    ''' <summary>
    ''' These are biCompression values. The "&amp;" suffix makes Long literals, which Option Strict
    ''' accepts here because each constant fits in Integer. BI_bitfields means three 4-byte colour
    ''' masks follow the 40-byte header.
    ''' </summary>
    Private Const BI_RGB As Integer = 0&
    Private Const BI_RLE8 As Integer = 1&
    Private Const BI_RLE4 As Integer = 2&
    Private Const BI_bitfields As Integer = 3&
    Private Const BI_JPEG As Integer = 4&
    Private Const BI_PNG As Integer = 5&
    Private Const BI_CMYK As Integer = 11&

    ''' <summary>
    ''' With 24 or 32 bits per pixel and BI_RGB, GDI reads no colour table, so the extra bytes in a
    ''' 1064-byte BITMAPINFO buffer are simply ignored.
    ''' </summary>
    Private Const BITMAPINFOHEADER_UDTsize As Integer = 40
    Private Const RGBQUAD_UDTsize As Integer = 4
    Private Const BITMAPINFO_UDTsize As Integer = 1064       '1064 = 40 + (4 * 256)
    Private Const CCHDEVICENAME As Integer = 32
    Private Const CCHFORMNAME As Integer = 32
    Private Const DEVMODE_UDTsize As Integer = 126

    ''' <summary>
    ''' These are GetDeviceCaps indexes. LOGPIXELSY gives pixels per logical inch: 96 at 100%
    ''' scaling, so a 12-point font is 12 * 96 / 72 = 16 pixels high.
    ''' </summary>
    Private Const DRIVERVERSION As Integer = 0
    Private Const TECHNOLOGY As Integer = 2
    Private Const HORZSIZE As Integer = 4
    Private Const VERTSIZE As Integer = 6
    Private Const HORZRES As Integer = 8
    Private Const VERTRES As Integer = 10
    Private Const BITSPIXEL As Integer = 12
    Private Const PLANES As Integer = 14
    Private Const NUMBRUSHES As Integer = 16
    Private Const NUMPENS As Integer = 18
    Private Const NUMMARKERS As Integer = 20
    Private Const NUMFONTS As Integer = 22
    Private Const PDEVICESIZE As Integer = 26
    Private Const CURVECAPS As Integer = 28
    Private Const LINECAPS As Integer = 30
    Private Const POLYGONALCAPS As Integer = 32
    Private Const TEXTCAPS As Integer = 34
    Private Const CLIPCAPS As Integer = 36
    Private Const RASTERCAPS As Integer = 38
    Private Const ASPECTX As Integer = 40
    Private Const ASPECTY As Integer = 42
    Private Const ASPECTXY As Integer = 44
    Private Const LOGPIXELSX As Integer = 88
    Private Const LOGPIXELSY As Integer = 90
    Private Const SIZEPALETTE As Integer = 104
    Private Const NUMRESERVED As Integer = 106
    Private Const COLORRES As Integer = 108

    Private Const FW_DONTCARE As Integer = 0
    Private Const FW_THIN As Integer = 100
    Private Const FW_NORMAL As Integer = 400
    Private Const FW_BOLD As Integer = 700
    ''' <summary>
    ''' The SIZE layout is cx then cy as Int32, matching the 8-byte buffer that
    ''' GetTextExtentPoint32_NoUDT fills.
    ''' </summary>
    Private Const SIZE_UDTsize As Integer = 8
    ''' <summary>
    ''' These are SetStretchBltMode values; HALFTONE has the same value as STRETCH_HALFTONE. After
    ''' selecting halftone mode, SetBrushOrgEx has to be called, or the brush origin is left
    ''' misaligned.
    ''' </summary>
    Private Const BLACKONWHITE As Integer = 1
    Private Const WHITEONBLACK As Integer = 2
    Private Const COLORONCOLOR As Integer = 3
    Private Const HALFTONE As Integer = 4
    ''' <summary>
    ''' DIB_RGB_COLORS means the colour table holds literal RGBQUAD entries. DIB_PAL_COLORS means it
    ''' holds 16-bit indexes into the selected palette.
    ''' </summary>
    Private Const DIB_RGB_COLORS As Integer = 0
    Private Const DIB_PAL_COLORS As Integer = 1
    'FONT CONSTANTS
    'PALETTEENTRY CONSTANTS
    Private Const PALETTEENTRY_UDTsize As Integer = 4
    ''' <summary>
    ''' A LOGPALETTE is a 4-byte header (version word, count word) followed by 4-byte entries. A
    ''' CreatePalette_NoUDT buffer for 256 colours is therefore 4 + 256 * 4 = 1028 bytes.
    ''' </summary>
    Private Const LOGPALETTE_UDTsize As Integer = 4

    Private Const hDC_MaxHandles As Integer = 250

    ''' <summary>
    ''' STRETCH_HALFTONE is the HALFTONE stretch mode; CLIP_DEFAULT_PRECIS is the CreateFont clip
    ''' precision that leaves clipping to GDI.
    ''' </summary>
    Private Const STRETCH_HALFTONE As Integer = 4
    Private Const CLIP_DEFAULT_PRECIS As Integer = 0

    ''' <summary>
    ''' Bits per pixel of the DIB sections that modDC creates.
    ''' </summary>
    Public Enum BitDepth As Integer
        ''' <summary>
        ''' Each DIB row is padded to a 4-byte boundary: stride = ((width * bpp + 31) \ 32) * 4. For
        ''' example, a width of 10 at BPP_24 is 240 bits, giving a stride of 32 bytes, 2 of them
        ''' padding.
        ''' </summary>
        BPP_16 = 16
        BPP_24 = 24
        BPP_32 = 32
    End Enum

    ''' <summary>
    ''' Colour depth of a new DC; val24 is the 24-bit RGB that the character rasters are drawn on.
    ''' </summary>
    Public Enum ColorDepth As Integer
        val24 = 24
    End Enum

    ''' <summary>
    ''' This enum exposes only PS_SOLID, with the same value as the private PS_SOLID constant.
    ''' </summary>
    Public Enum PenStyle As Integer
        PS_SOLID = &H0
    End Enum

    ''' <summary>
    ''' Brush kinds for hBrush_CreateHatchBrush: HS_SOLID a solid brush, HATCH_BITMAP_1 to 8 a
    ''' pattern brush from a bit string, ALTERNATE_OFF an all-white pattern. Any other value is a
    ''' native CreateHatchBrush style (HS_HORIZONTAL to HS_DIAGCROSS).
    ''' </summary>
    Public Enum HatchBrushConstants As Integer
        ''' <summary>
        ''' ALTERNATE_OFF is -1 and the HATCH_BITMAP values start at 101. Neither can collide with a
        ''' native hatch style (0 to 5) or any HS_ constant, which all lie below 26.
        ''' </summary>
        ALTERNATE_OFF = -1
        HS_SOLID = 8
        HATCH_BITMAP_1 = 101
        HATCH_BITMAP_2 = 102
        HATCH_BITMAP_3 = 103
        HATCH_BITMAP_4 = 104
        HATCH_BITMAP_5 = 105
        HATCH_BITMAP_6 = 106
        HATCH_BITMAP_7 = 107
        HATCH_BITMAP_8 = 108
    End Enum

    Public Enum MapModeConstants As Integer
        MM_TEXT = 1
    End Enum

    ''' <summary>
    ''' The CreateFont output precision, quality, pitch and family values that hDC_DrawText uses;
    ''' each default lets the font mapper choose.
    ''' </summary>
    Public Enum OutPrecision As Integer
        OUT_DEFAULT_PRECIS = 0
    End Enum

    Public Enum Quality As Integer
        DEFAULT_QUALITY = 0
    End Enum

    Public Enum VariantPitch As Integer
        DEFAULT_PITCH = 0
    End Enum

    Public Enum FamilyFont As Integer
        FF_DONTCARE = 0
    End Enum

    ''' <summary>
    ''' SetBkMode value: TRANSPARENT leaves the background behind text untouched.
    ''' </summary>
    Public Enum BackgroundMode As Integer
        TRANSPARENT = BM_TRANSPARENT
    End Enum


    ''' <summary>
    ''' This marks the whole process as DPI aware, so GDI coordinates are physical pixels rather
    ''' than scaled ones.
    ''' </summary>
    Private Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    ''' <summary>
    ''' This returns the thread's previous context, which should be restored afterwards; it returns
    ''' IntPtr.Zero if the context is rejected. On Windows builds without this export, calling it
    ''' throws EntryPointNotFoundException.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SetThreadDpiAwarenessContext(ByVal dpiContext As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetThreadDpiAwarenessContext() As IntPtr
    End Function

    ''' <summary>
    ''' The desktop window handle passed to GetDC yields a screen DC. That DC must go back through
    ''' ReleaseDC with the same handle, not DeleteDC.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetDesktopWindow() As IntPtr
    End Function

    ''' <summary>
    ''' When pgi is Nothing, GetCharABCWidthsI reads glyph indexes giFirst through giFirst + cgi -
    ''' 1, and lpabc must hold cgi entries. A glyph's advance is A + B + C; for example, 1 + 6 + 1
    ''' gives 8 pixels.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Function GetCharABCWidthsI(hdc As IntPtr, giFirst As UInteger, cgi As UInteger, pgi() As UInt16, <[In]> <Out> lpabc() As ABC) As Integer
    End Function

    ''' <summary>
    ''' lpabc must hold giLast - giFirst + 1 entries; for codes 32 to 126 that is 95. These integer
    ''' ABC calls return 0 on failure and for fonts that are not TrueType.
    ''' </summary>
    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)>
    Private Function GetCharABCWidthsW(hdc As IntPtr,
     ByVal giFirst As UInteger,
     ByVal giLast As UInteger,
    <[In]> <Out> lpabc() As ABC
  ) As Integer
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Ansi)>
    Private Function GetCharABCWidthsA(hdc As IntPtr,
     ByVal giFirst As UInteger,
     ByVal giLast As UInteger,
    <[In]> <Out> lpabc() As ABC
  ) As Integer
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Auto)>
    Private Function GetCharABCWidths(hdc As IntPtr,
     ByVal giFirst As UInteger,
     ByVal giLast As UInteger,
    <[In]> <Out> lpabc() As ABC
  ) As Integer
    End Function

    ''' <summary>
    ''' The float variant also works for non-TrueType fonts, reporting widths in logical units as
    ''' Single.
    ''' </summary>
    <DllImport("GDI32", SetLastError:=True)>
    Private Function GetCharABCWidthsFloat(hdc As IntPtr, iFirstChar As UInteger, iLastChar As UInteger, <[In]> <Out> lpABCF() As ABCFLOAT) As Integer
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Ansi)>
    Private Function GetTextMetricsA(hdc As IntPtr, <Out> ByRef lptm As TEXTMETRICA) As Boolean
    End Function

    ''' <summary>
    ''' The Boolean return turns the previous mode into True, or False when the call fails.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Function SetMapMode(hdc As IntPtr, imode As Integer) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Function SetTextAlign(hdc As IntPtr,
     ByVal iAlign As UInteger
  ) As Boolean
    End Function

    ''' <summary>
    ''' cbString is a character count. The result is in logical units and leaves out any italic
    ''' overhang. System.Drawing.Size has the same two-Int32 layout as SIZE.
    ''' </summary>
    <DllImport("gdi32.dll", CharSet:=CharSet.Ansi)>
    Private Function GetTextExtentPoint32A(hdc As IntPtr, lpString As String, cbString As Integer, <Out> ByRef lpSize As Size) As Boolean
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)>
    Private Function GetTextExtentPoint32W(hdc As IntPtr, lpString As String, cbString As Integer, <Out> ByRef lpSize As Size) As Boolean
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Auto)>
    Private Function GetTextExtentPoint32(hdc As IntPtr, lpString As String, cbString As Integer, <Out> ByRef lpSize As Size) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Function GetCharacterPlacementA(
     hdc As IntPtr,
     lpString As String, nCount As Integer, nMaxExtent As Integer,
     ByRef lpResults As GCP_RESULTSA, dwFlags As UInteger
  ) As UInteger
    End Function

    ''' <summary>
    ''' This returns 0 when hWnd is not a valid window.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetDpiForWindow(hWnd As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The Point is passed by value as two Int32 values. dwFlags 0 returns IntPtr.Zero off-screen,
    ''' 1 returns the primary monitor and 2 returns the nearest one.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function MonitorFromPoint(pt As Point, dwFlags As UInt32) As IntPtr
    End Function

    ''' <summary>
    ''' The result is an HRESULT, where IntPtr.Zero means success. A dpiType of 0 asks for the
    ''' effective DPI.
    ''' </summary>
    <DllImport("shcore.dll", SetLastError:=True)>
    Private Function GetDpiForMonitor(hMonitor As IntPtr, dpiType As Integer, ByRef outDPIx As UInteger, ByRef outDPIy As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' The caller owns the returned icon handle and must free it with DestroyIcon. The index is
    ''' passed ByRef because the call can write it.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Function ExtractAssociatedIcon(hInst As IntPtr, iconPath As String, ByRef index As Int16) As IntPtr
    End Function

    ''' <summary>
    ''' CloseHandle is for kernel handles; GDI handles are released with DeleteObject or DeleteDC
    ''' instead.
    ''' </summary>
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer

    ''' <summary>
    ''' memcmp returns 0 when the first count bytes match, otherwise the sign of the first differing
    ''' byte's difference. Both arrays must hold at least count bytes.
    ''' </summary>
    <DllImport("msvcrt.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, SetLastError:=False)>
    Private Function memcmp(b1 As Byte(), b2 As Byte(), count As UIntPtr) As Integer
    End Function

    ''' <summary>
    ''' MemSet writes the low byte of c into byteCount bytes. The returned pointer refers to the
    ''' array, which was pinned only for the duration of the call.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl, SetLastError:=False)>
    Private Function MemSet(b1 As Byte(), c As Integer, byteCount As Integer) As IntPtr
    End Function

    Private Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' CreateDC_NoUDT uses the ANSI entry point. Passing the first byte of a DEVMODE buffer ByRef
    ''' passes its address. The DC it returns must be freed with DeleteDC.
    ''' </summary>
    Private Declare Function CreateDC_NoUDT Lib "gdi32" Alias "CreateDCA" (ByVal lpDriverName As String, ByVal lpDeviceName As String, ByVal lpOutput As String, ByRef lpInitData As Byte) As IntPtr

    Private Declare Function GetDC Lib "user32" (ByVal hWnd As IntPtr) As IntPtr

    Private Declare Function ReleaseDC Lib "user32" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' lpvBits receives pixel memory owned by the bitmap, valid only until DeleteObject. A negative
    ''' biHeight in the header makes rows top-down. Passing IntPtr.Zero as hSection lets the system
    ''' allocate the memory.
    ''' </summary>
    Private Declare Function CreateDIBSection_NoUDT Lib "gdi32" Alias "CreateDIBSection" (ByVal hdc As IntPtr, ByVal pBitmapInfo As Byte(), ByVal un As Integer, ByRef lpvBits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As UInteger) As IntPtr

    ''' <summary>
    ''' CreateCompatibleBitmap copies the format of the bitmap currently selected into hdc. A fresh
    ''' memory DC still holds its default 1x1 monochrome bitmap, so passing one yields a monochrome
    ''' bitmap.
    ''' </summary>
    Private Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr

    ''' <summary>
    ''' StretchDIBits returns the number of scan lines copied, or 0 on failure. lpBits points at raw
    ''' rows described by the lpBitsInfo bytes.
    ''' </summary>
    Private Declare Function StretchDIBits_NoUDT_ByVal Lib "gdi32" Alias "StretchDIBits" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal wSrcWidth As Integer, ByVal wSrcHeight As Integer, ByVal lpBits As IntPtr, ByVal lpBitsInfo As Byte(), ByVal wUsage As Integer, ByVal dwRop As Integer) As Integer

    ''' <summary>
    ''' SetDIBColorTable only works when hdc has a DIB section of 8 or fewer bits per pixel
    ''' selected. Each Integer is one RGBQUAD.
    ''' </summary>
    Private Declare Function SetDIBColorTable Lib "gdi32" (ByVal hdc As IntPtr, ByVal un1 As Integer, ByVal un2 As Integer, ByVal pcRGBQuad() As Integer) As Integer

    Private Declare Function CreatePalette_NoUDT Lib "gdi32" Alias "CreatePalette" (ByVal lpLogPalette As Byte()) As IntPtr

    ''' <summary>
    ''' A negative nHeight matches character height and a positive one matches cell height. The font
    ''' must be deselected before it is passed to DeleteObject.
    ''' </summary>
    Private Declare Function CreateFont Lib "gdi32" Alias "CreateFontA" (ByVal nHeight As Integer, ByVal nWidth As Integer, ByVal nEscapement As Integer, ByVal nOrientation As Integer, ByVal fnWeight As Integer, ByVal fdwItalic As Boolean, ByVal fdwUnderline As Boolean, ByVal fdwStrikeOut As Boolean, ByVal fdwCharSet As Integer, ByVal fdwOutputPrecision As Integer, ByVal fdwClipPrecision As Integer, ByVal fdwQuality As Integer, ByVal fdwPitchAndFamily As Integer, ByVal lpszFace As String) As IntPtr

    Private Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Integer, ByVal nWidth As Integer, ByVal crColor As Integer) As IntPtr

    Private Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As IntPtr

    Private Declare Function CreateHatchBrush Lib "gdi32" (ByVal nIndex As Integer, ByVal crColor As Integer) As IntPtr

    Private Declare Function CreatePatternBrush Lib "gdi32" (ByVal hBitmap As IntPtr) As IntPtr

    Private Declare Function CreateDIBPatternBrush Lib "gdi32" (ByVal hPackedDIB As IntPtr, ByVal wUsage As Integer) As IntPtr

    ''' <summary>
    ''' Arc direction 1 is counterclockwise and 2 is clockwise. The call returns the previous
    ''' direction so it can be restored.
    ''' </summary>
    Private Declare Function SetArcDirection Lib "gdi32" (ByVal hdc As IntPtr, ByVal ArcDirection As Integer) As Integer

    Private Declare Function GetArcDirection Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' AngleArc draws a line from the current position to the arc start, then the arc, and moves
    ''' the current position to the arc end. Angles are in degrees, with positive values
    ''' counterclockwise.
    ''' </summary>
    Private Declare Function AngleArc Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal dwRadius As Integer, ByVal eStartAngle As Single, ByVal eSweepAngle As Single) As Integer

    Private Declare Function Arc Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nXStartArc As Integer, ByVal nYStartArc As Integer, ByVal nXEndArc As Integer, ByVal nYEndArc As Integer) As Boolean

    ''' <summary>
    ''' nCount is a point count, not a byte count. The array must hold at least nCount *
    ''' POINTAPI_UDTsize bytes, each point being X then Y as little-endian Int32; a triangle needs
    ''' 24 bytes.
    ''' </summary>
    Private Declare Function Polygon_NoUDT Lib "gdi32" Alias "Polygon" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal nCount As Integer) As Integer

    Private Declare Function Polyline_NoUDT Lib "gdi32" Alias "Polyline" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal nCount As Integer) As Integer

    ''' <summary>
    ''' cPoints must be 1 + 3 per segment, so two curves need 7 points.
    ''' </summary>
    Private Declare Function PolyBezier_NoUDT Lib "gdi32" Alias "PolyBezier" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal cPoints As Integer) As Integer

    Private Declare Function ArcTo Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nXRadial1 As Integer, ByVal nYRadial1 As Integer, ByVal nXRadial2 As Integer, ByVal nYRadial2 As Integer) As Boolean

    ''' <summary>
    ''' PolylineTo and PolyBezierTo start from the current position and leave it at the last point;
    ''' PolyBezierTo's cPoints must be a multiple of 3.
    ''' </summary>
    Private Declare Function PolylineTo_NoUDT Lib "gdi32" Alias "PolylineTo" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal nCount As Integer) As Integer

    Private Declare Function PolyBezierTo_NoUDT Lib "gdi32" Alias "PolyBezierTo" (ByVal hdc As IntPtr, ByVal lpPointArray As Byte(,), ByVal cPoints As Integer) As Integer

    Private Declare Function LineTo Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer

    ''' <summary>
    ''' Path calls must run in this order: BeginPath, the drawing calls, EndPath, then StrokePath,
    ''' FillPath or StrokeAndFillPath. Each of those three discards the path afterwards. FillPath
    ''' closes any open figures.
    ''' </summary>
    Private Declare Function BeginPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function EndPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function StrokePath Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function FillPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function CloseFigure Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function StrokeAndFillPath Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function AbortPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer

    Private Declare Function FlattenPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' Calling GetPath with nSize 0 returns the number of points needed, so it is called twice:
    ''' once to size the arrays, once to fill them. The type array gets one byte per point.
    ''' </summary>
    Private Declare Function GetPath Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal lpPoints As Point(), ByVal lpTypeFirst As Byte(), ByVal nSize As Integer) As Integer


    ''' <summary>
    ''' lpPoints receives 8 bytes per point.
    ''' </summary>
    Private Declare Function GetPath_BYTES Lib "gdi32.dll" Alias "GetPath" (ByVal hdc As IntPtr, ByVal lpPoints As Byte(), ByVal lpTypeFirst As Byte(), ByVal nSize As Integer) As Integer




    Private Declare Function GetCurrentPositionEx Lib "gdi32.dll" (ByVal hDC As IntPtr, ByRef lpPoint As Point) As Boolean

    Private Declare Function SetPolyFillMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal polyFillMode As Integer) As Integer

    ''' <summary>
    ''' The bitmap must not be selected into any DC during GetDIBits. Passing Nothing as retBytes
    ''' fills only the header. retBMPinfo is the first byte of a BITMAPINFO buffer, passed ByRef.
    ''' </summary>
    Private Declare Function GetDIBits Lib "gdi32" (ByVal hDC As IntPtr, ByVal hBMP As IntPtr, ByVal startScan As Integer, ByVal scanNumLines As Integer, ByVal retBytes As Byte(), ByRef retBMPinfo As Byte, ByVal uUsage As Integer) As Integer

    ''' <summary>
    ''' A new memory DC starts with a 1x1 monochrome bitmap. SelectObject returns the object it
    ''' replaces, which must be selected back before DeleteDC.
    ''' </summary>
    Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr

    Private Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr

    Private Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer

    Private Declare Function GetCurrentObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal uObjectType As Integer) As IntPtr

    Private Declare Function GetObjectInfo Lib "gdi32" Alias "GetObject" (ByVal hGDIobj As IntPtr, ByVal cbBuffer As Integer, ByVal udtBytes As Byte()) As Integer

    ''' <summary>
    ''' A palette takes effect only after SelectPalette followed by RealizePalette.
    ''' </summary>
    Private Declare Function SelectPalette Lib "gdi32" (ByVal hdc As IntPtr, ByVal hPalette As IntPtr, ByVal bForceBackground As Integer) As IntPtr

    Private Declare Function RealizePalette Lib "gdi32" (ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' Colours are COLORREF values laid out &amp;H00BBGGRR, so red is &amp;HFF and blue is
    ''' &amp;HFF0000.
    ''' </summary>
    Private Declare Function SetTextColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer

    Private Declare Function SetBkMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal nBkMode As Integer) As Integer

    Private Declare Function SetBkColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer

    ''' <summary>
    ''' nCount counts characters. When TA_UPDATECP is set, X and Y are ignored and the current
    ''' position is used instead.
    ''' </summary>
    Private Declare Function TextOut Lib "gdi32" Alias "TextOutA" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal lpString As String, ByVal nCount As Integer) As Integer

    Private Declare Function Ellipse Lib "gdi32" (ByVal hDC As IntPtr, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer

    Private Declare Function SetStretchBltMode Lib "gdi32" (ByVal hdc As IntPtr, ByVal nStretchMode As Integer) As Integer

    Private Declare Function SetBrushOrgEx_NoUDT Lib "gdi32" Alias "SetBrushOrgEx" (ByVal hdc As IntPtr, ByVal nXOrg As Integer, ByVal nYOrg As Integer, ByVal lppt As Byte()) As Integer

    ''' <summary>
    ''' Source pixels equal to crTransparent are skipped. The image stretches when the source and
    ''' destination sizes differ.
    ''' </summary>
    Private Declare Function TransparentBlt Lib "msimg32.dll" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal crTransparent As Integer) As Boolean

    ''' <summary>
    ''' GetPixel returns -1 (CLR_INVALID) for points outside the clip region.
    ''' </summary>
    Private Declare Function GetPixel Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer

    ''' <summary>
    ''' FillRect leaves out the right and bottom edges, so a rectangle of 0, 0, 10, 5 fills exactly
    ''' 10 by 5 pixels.
    ''' </summary>
    Private Declare Function FillRect_NoUDT Lib "user32" Alias "FillRect" (ByVal hdc As IntPtr, ByVal lpRect As Byte(), ByVal hBrush As IntPtr) As Integer

    Private Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal XSrc As Integer, ByVal YSrc As Integer, ByVal dwRop As Integer) As Integer

    Private Declare Function StretchBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal XSrc As Integer, ByVal YSrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Integer

    Private Declare Function SetPixelV Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal crColor As Integer) As Integer

    ''' <summary>
    ''' blendFunction packs BlendOp into byte 0, flags into byte 1, SourceConstantAlpha into byte 2
    ''' and AlphaFormat into byte 3. A constant alpha of 128 is &amp;H800000; adding per-pixel alpha
    ''' (1 in byte 3) gives &amp;H1800000, which requires a premultiplied 32-bit source.
    ''' </summary>
    Private Declare Function AlphaBlend_INTfunc Lib "gdi32" Alias "GdiAlphaBlend" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal XSrc As Integer, ByVal YSrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal blendFunction As Integer) As Integer

    ''' <summary>
    ''' hbmMask1bit must be a monochrome bitmap.
    ''' </summary>
    Private Declare Function MaskBlt Lib "gdi32" (ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal width As Integer, ByVal height As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal hbmMask1bit As IntPtr, ByVal xMask As Integer, ByVal yMask As Integer, ByVal rop As Integer) As Integer

    ''' <summary>
    ''' lpPoint receives the previous position as 8 bytes, or may be Nothing.
    ''' </summary>
    Private Declare Function MoveToEx_NoUDT Lib "gdi32" Alias "MoveToEx" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal lpPoint As Byte()) As Integer

    ''' <summary>
    ''' GetClipBox writes a 16-byte RECT and returns the clip region type.
    ''' </summary>
    Private Declare Function GetClipBox_NoUDT Lib "gdi32" Alias "GetClipBox" (ByVal hdc As IntPtr, ByVal lpRect As Byte()) As Integer

    Private Declare Function GetSysColor Lib "user32" (ByVal nIndex As Integer) As Integer


    ''' <summary>
    ''' A cosmetic pen must have a width of 1. Unless PS_USERSTYLE is set, dwStyleCount must be 0
    ''' and lpStyle IntPtr.Zero.
    ''' </summary>
    <DllImport("gdi32.dll", ExactSpelling:=True, SetLastError:=True)>
    Private Function ExtCreatePen(ByVal dwPenStyle As Integer, ByVal dwWidth As Integer, ByRef lplb As LogBrush, ByVal dwStyleCount As Integer, ByVal lpStyle As IntPtr) As IntPtr
    End Function

    Private Declare Function GetTextExtentPoint32_NoUDT Lib "gdi32" Alias "GetTextExtentPoint32A" (ByVal hdc As IntPtr, ByVal lpsz As String, ByVal cbString As Integer, ByVal lpSize As Byte()) As Integer

    ''' <summary>
    ''' Calling GetObject_NoUDT with nCount 0 and Nothing returns the required size. For a font the
    ''' buffer receives a 60-byte LOGFONTA.
    ''' </summary>
    Private Declare Function GetObject_NoUDT Lib "gdi32" Alias "GetObjectA" (ByVal hObject As IntPtr, ByVal nCount As Integer, ByVal lpObject As Byte()) As Integer

End Module
