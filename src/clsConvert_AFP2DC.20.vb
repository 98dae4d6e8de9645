' Renders one page of an AFP stream into a bitmap and manages the resources that rendering leaves
' behind. AFP2Bitmap_DrawBPS creates a device context of the page size and walks structured fields
' from a given offset. It hands font-map fields and image and other fields to type-specific
' routines that draw onto that DC, stops at a terminating field type, and then turns the DC into a
' Bitmap. Fonts, cached images, privately installed outline fonts and temporary ICC profile files
' are kept in class state across calls and released together by Dispose. The constructor writes
' the default CMYK profile to a temp file that Dispose later deletes.
Imports System.IO
Imports System.Windows.Media

Partial Friend Class clsConvert_AFP2DC
    Implements IDisposable

    ''' <summary>
    ''' Field reader used by the page loop; AFP2DC_GetPageInfo forwards to it unchanged.
    ''' </summary>
    Private modAFP As New clsAFP

    ' AFPread MCF variables
    Private AFPread_RES_OutlineCount As Integer = 0

    ' Common High Level Structured Field (HLSF) variables

    ' Common Overlay variables
    Private AFP2DC_EnablePFMconversion As Boolean = True
    ''' <summary>
    ''' Starts with one empty element. Each page draw begins with fileFontMap pointing at this same
    ''' array, so entries filled in before the draw are visible to that page.
    ''' </summary>
    Private AFPread_PageFontMap() As AFPfont = New AFPfont(0) {}

    ' Common Image InMemory variables
    Private AFP2DC_BBC_TwoPowersINT() As Integer = {1, 2, 4, 8, 16, 32, 64, 128, 256, 512, 1024, 2048, 4096, 8192, 16384, 32768, 65536}

    ' GDIplus variables
    ''' <summary>
    ''' The array starts with one empty element. AFP2DC_CachedImageCount is the number of slots in
    ''' use.
    ''' </summary>
    Private AFP2DC_CachedImageArray() As AFP2DC_cachedImage = {New AFP2DC_cachedImage}
    Private AFP2DC_CachedImageCount As Integer = 0

    ' common color conversion variables
    Private AFP2DC_ColorContextFN_CMYK As String = ""
    ''' <summary>
    ''' Path of a temporary RGB profile file. SetColorContext_RGB deletes that file and blanks the
    ''' path, and Dispose deletes the file only if it still exists.
    ''' </summary>
    Private AFP2DC_ColorContextFN_RGB As String = ""
    ''' <summary>
    ''' The constructor disposes this initial instance and replaces it with one built from the CMYK
    ''' and RGB contexts.
    ''' </summary>
    Private AFP2DC_ColorConverter As New ColorConverter_RGBxCMYK

    ''' <summary>
    ''' Draws one page onto a fresh DC and returns it as retImgBMP. afpFileOffset is ByRef, so after
    ''' the call it holds the position where the loop stopped. Width, height and DPI are passed
    ''' straight through to the ret* outputs.
    ''' </summary>
    Public Function AFP2Bitmap_DrawBPS(ByVal afpFileNumber As Long, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByVal afpFileName As String, ByVal afpPageWidth As Integer, ByVal afpPageHeight As Integer, ByVal scaleImageDPIx As Integer, ByVal scaleImageDPIy As Integer, ByVal ExternalResourcePaths As String, ByRef retImgBMP As Bitmap, ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer, ByRef retObjNumBytes As Integer, ByRef transColor As Integer) As Boolean
        Dim hDCpage As System.IntPtr
        ' A zero offset is treated as 1 before any field is read.
        If afpFileOffset = 0 Then afpFileOffset = 1
        ' Local EXTRA variables for AFP2WMF structured field
        Dim lastSF_afpFileOffset As Integer
        Dim currSF_afpFileOffset As Integer
        Dim currSF_type As Integer
        Dim currSF_len As Integer
        ' Local variables for page image size and dpi
        Dim imagePageSizeW As Integer
        Dim imagePageSizeH As Integer
        Dim imagePageDpiX As Integer
        Dim imagePageDpiY As Integer
        Dim clearCache As Integer
        Dim bitsPerPix As Integer = 32
        Dim coordConvX As Single
        Dim coordConvY As Single
        Dim retStartTick As Integer = System.Environment.TickCount
        Dim fileFontMap() As AFPfont = New AFPfont(0) {}
        Dim pageBackColor As Integer = -1
        imagePageSizeW = afpPageWidth
        imagePageSizeH = afpPageHeight
        imagePageDpiX = scaleImageDPIx
        imagePageDpiY = scaleImageDPIy
        ' Both operands come from scaleImageDPIx, so the ratio is 1; for example, 300 / 300 gives
        ' 1.
        coordConvX = imagePageDpiX / scaleImageDPIx
        coordConvY = imagePageDpiY / scaleImageDPIy
        If hDCpage <> IntPtr.Zero Then
            hDCpage = hDCpage
        End If
        pageBackColor = -1
        If AFP2DC_CurrFileState.startFieldType = 13871199 Then
        End If
        ' The DC is created at page size with 32 bits per pixel and background value -1. Every
        ' drawing routine below receives this handle.
        hDCpage = modDC.hDC_Create(imagePageSizeW, imagePageSizeH, bitsPerPix, pageBackColor, True)
        Dim nextSF_afpFileOffset As Integer
        Dim nextSF_type As Integer
        Dim nextSF_len As Integer
        ' Copy pre-filled array of AFP fonts defined on the fly
        fileFontMap = AFPread_PageFontMap
        ' A read starts only while the offset is at most size minus 7. With a size of 100, the
        ' last start is 93, which leaves bytes 93 to 100 (eight bytes) still in range.
        Do While afpFileOffset <= afpFileSize - 7
            Call modAFP.AFPfile_ReadField("", afpFileOffset, nextSF_type, nextSF_len, afpFileNumber, False)
            Select Case nextSF_type
                Case &HD3AB8A, &HD3B18A
                    ' The buffer holds exactly nextSF_len bytes; a length of 0 gives an empty
                    ' array.
                    Dim mcfData(nextSF_len - 1) As Byte
                    Call FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, mcfData)
                    Call AFP2DC_DoMCF(mcfData, nextSF_len, fileFontMap, afpFileName, afpFileNumber, ExternalResourcePaths)
                Case &HD3A89B
                    Call AFP2DC_DoBPT(hDCpage, imagePageSizeW, imagePageSizeH, afpFileNumber, afpFileOffset, afpFileSize, fileFontMap, imagePageDpiX, imagePageDpiY, scaleImageDPIx, scaleImageDPIy, lastSF_afpFileOffset, currSF_afpFileOffset, currSF_type, currSF_len, nextSF_afpFileOffset)
                    ' Continue Do skips the length advance at the bottom of the loop, so the next
                    ' iteration reads from whatever afpFileOffset holds after the drawing call
                    ' returns. The image branches below work the same way.
                    Continue Do
                Case &HD3A87B
                    Call AFP2DC_DoBII("", hDCpage, afpFileNumber, afpFileOffset, nextSF_type, afpFileSize, imagePageDpiX, imagePageDpiY, scaleImageDPIx, scaleImageDPIy, nextSF_len, 0, 0)
                    Continue Do
                Case &HD3A892, &HD3A8BB, &HD3A8EB, &HD3A8FB
                    Call AFP2DC_DoBIMorBIIorBGRorBBC(afpFileName, hDCpage, afpFileNumber, afpFileOffset, nextSF_type, afpFileSize, imagePageDpiX, imagePageDpiY, scaleImageDPIx, scaleImageDPIy, nextSF_len, 0, 0, "", 0)
                    Continue Do
                Case &HD3A95F
                    ' This field type ends the page: the loop exits without adding its length, so
                    ' afpFileOffset still points at it.
                    Exit Do
            End Select
            ' Only the two font-map types and unrecognized types reach this step. Unrecognized
            ' fields are skipped by their length.
            afpFileOffset = afpFileOffset + nextSF_len
        Loop

        ' Everything was drawn on hDCpage; the page bitmap is taken from it.
        retImgBMP = System.Drawing.Image.FromHbitmap(modDC.hDC_GetHBitMap(hDCpage))
        ' The bitmap is built from the DC's handle before the DC is destroyed.
        modDC.hDC_Destroy(hDCpage)
        retImgDCwidth = imagePageSizeW
        retImgDCheight = imagePageSizeH
        retImgDCdpiX = imagePageDpiX
        retImgDCdpiY = imagePageDpiY

        ' Every path that reaches the end of the loop returns True.
        Return True

    End Function

    ''' <summary>
    ''' Uninstalls and deletes each loaded outline font, choosing the route from the upper-cased
    ''' extension of FontFileName1. A ".TTF" file is deleted only if its uninstall succeeds. A
    ''' ".PFM" entry uninstalls as a pair, and both files are deleted on success. Entries with any
    ''' other extension are left untouched. Afterwards the list is reset to one empty element with a
    ''' count of 0, whatever the individual results were.
    ''' </summary>
    Private Sub AFP2DC_UnloadOutlines()
        Dim basePath As String = System.IO.Path.GetTempPath()
        If Right(basePath, 1) <> "\" Then basePath = basePath & "\"
        Dim fIdx As Integer
        Dim fFamInst As String = "", f1 As String = "", f2 As String = ""
        Dim rc As Boolean = True
        For fIdx = 0 To AFPread_RES_OutlineCount - 1
            fFamInst = AFPread_RES_OutlinesLoaded(fIdx).FontFamilyNameInstalled
            f1 = AFPread_RES_OutlinesLoaded(fIdx).FontFileName1
            f2 = AFPread_RES_OutlinesLoaded(fIdx).FontFileName2
            If UCase(f1).EndsWith(".TTF") Then
                rc = TTFfile_UninstallFontFilePrivate(f1)
                If rc Then File_Delete(f1)
            ElseIf UCase(f1).EndsWith(".PFM") Then
                rc = PFM_UninstallFontFilePrivate(f1, f2)
                If rc Then
                    File_Delete(f1)
                    File_Delete(f2)
                End If
            End If
        Next
        ReDim AFPread_RES_OutlinesLoaded(0)
        AFPread_RES_OutlineCount = 0
    End Sub

    ''' <summary>
    ''' Turns each character into one byte through Asc, so "AB" gives {65, 66} with a count of 2. An
    ''' empty string gives an empty array with a count of 0. A character whose Asc value is above
    ''' 255 makes CByte throw an OverflowException.
    ''' </summary>
    Private Sub ArrayB_FromString(ByVal theString As String, ByRef theByteArray() As Byte, ByRef theByteCount As Integer)
        Dim ch As Integer
        theByteCount = Len(theString)
        ReDim theByteArray(theByteCount - 1)
        For ch = 0 To theByteCount - 1
            theByteArray(ch) = CByte(Asc(Mid(theString, ch + 1, 1)))
        Next
    End Sub

    ''' <summary>
    ''' Releases cached images for slots 0 to AFP2DC_CachedImageCount - 1. Only slots with resOffset
    ''' above 0 that hold an image are disposed; those are reset to offset -1 and zero uses. The
    ''' array keeps its length, and only the count and the byte total go back to 0.
    ''' </summary>
    Private Sub AFP2DC_GDIplus_CachedImages_Unload()
        Dim imgIDX As Integer
        For imgIDX = 0 To AFP2DC_CachedImageCount - 1
            If AFP2DC_CachedImageArray(imgIDX).resOffset > 0 Then
                If Not IsNothing(AFP2DC_CachedImageArray(imgIDX).resImage) Then
                    AFP2DC_CachedImageArray(imgIDX).resImage.Dispose()
                    AFP2DC_CachedImageArray(imgIDX).resImage = Nothing
                    AFP2DC_CachedImageArray(imgIDX).resTimesUsed = 0
                    AFP2DC_CachedImageArray(imgIDX).resOffset = -1
                End If
            End If
        Next
        AFP2DC_CachedImageCount = 0
        AFP2DC_CachedImageTotalSizeBytes = 0
    End Sub

    Public Function AFP2DC_GetPageInfo(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByRef afpPageW As Integer, ByRef afpPageH As Integer, ByRef afpPageDPIx As Integer, ByRef afpPageDPIy As Integer, ByRef afpPageName As String, ByVal ExternalResourcePaths As String, ByRef retPageMMname As String, Optional ByVal openFileNumber As Long = -1, Optional ByVal retBPGmmPageNum As Integer = 0) As Boolean
        Return modAFP.AFPread_GetPageInfo(afpFileName, afpPageOffset, afpPageW, afpPageH, afpPageDPIx, afpPageDPIy, afpPageName, ExternalResourcePaths, retPageMMname, openFileNumber, retBPGmmPageNum)
    End Function

    ''' <summary>
    ''' Drops all cached AFP fonts by resetting the array to one empty element with a count of 0.
    ''' </summary>
    Private Sub AFP2DC_GDIplus_CachedFonts_Unload()
        ReDim AFPread_RES_AFPfonts(0)
        AFPread_RES_AFPfontCount = 0
    End Sub

#Region " IDisposable Support"
    ' To detect redundant calls

    Public Sub SetColorContext_CMYK(ByVal iccProfileFN As String)
        ' An empty path clears the CMYK context instead of loading a profile.
        If iccProfileFN = "" Then
            AFP2DC_ColorContext_CMYK = Nothing
        Else
            ' New Uri needs an absolute path; a relative one throws UriFormatException.
            AFP2DC_ColorContext_CMYK = New ColorContext(New System.Uri(iccProfileFN))
            ' Once a caller supplies a profile, the temporary default file written by the
            ' constructor is deleted. Blanking the name keeps Dispose from deleting it again.
            If AFP2DC_ColorContextFN_CMYK <> "" Then
                If System.IO.File.Exists(AFP2DC_ColorContextFN_CMYK) Then File_Delete(AFP2DC_ColorContextFN_CMYK)
            End If
            AFP2DC_ColorContextFN_CMYK = ""
        End If
    End Sub

    Public Sub SetColorContext_RGB(ByVal iccProfileFN As String)
        If iccProfileFN = "" Then
            AFP2DC_ColorContext_RGB = Nothing
        Else
            AFP2DC_ColorContext_RGB = New ColorContext(New System.Uri(iccProfileFN))
            If AFP2DC_ColorContextFN_RGB <> "" Then
                If System.IO.File.Exists(AFP2DC_ColorContextFN_RGB) Then File_Delete(AFP2DC_ColorContextFN_RGB)
            End If
            AFP2DC_ColorContextFN_RGB = ""
        End If
    End Sub

    Public Sub New()
        ' The embedded CMYK profile is written to a temp file first, because ColorContext loads
        ' the profile from a file URI.
        AFP2DC_ColorContextFN_CMYK = System.IO.Path.GetTempFileName()
        System.IO.File.WriteAllBytes(AFP2DC_ColorContextFN_CMYK, My.Resources.eciCMYK_v2)
        AFP2DC_ColorContext_CMYK = New ColorContext(New System.Uri(AFP2DC_ColorContextFN_CMYK))
        ' Field initializers run before this body, so the converter already exists here and is
        ' disposed before being replaced.
        If Not IsNothing(AFP2DC_ColorConverter) Then AFP2DC_ColorConverter.Dispose()
        AFP2DC_ColorConverter = New ColorConverter_RGBxCMYK(AFP2DC_ColorContext_CMYK, AFP2DC_ColorContext_RGB)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposedValue guard makes repeated calls do nothing. The flag is set even when
        ' disposing is False, although managed cleanup then runs nowhere.
        If Not Me.disposedValue Then
            If disposing Then
                AFP2DC_UnloadOutlines()
                AFP2DC_GDIplus_CachedImages_Unload()
                AFP2DC_GDIplus_CachedFonts_Unload()
                ' The profile files are deleted only if they exist, which covers paths already
                ' cleared by the SetColorContext methods.
                If System.IO.File.Exists(AFP2DC_ColorContextFN_CMYK) Then File_Delete(AFP2DC_ColorContextFN_CMYK)
                If System.IO.File.Exists(AFP2DC_ColorContextFN_RGB) Then File_Delete(AFP2DC_ColorContextFN_RGB)
                If Not IsNothing(AFP2DC_ColorConverter) Then AFP2DC_ColorConverter.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

    Private Structure AFP2DC_FileState
        Public afpFileName As String
        Public afpFileSize As Long
        Public afpFileNumber As Long
        Public lndOffsetX As Integer
        Public lndOffsetY As Integer
        Public ipsOffsetX As Integer
        Public ipsOffsetY As Integer
        Public colorForSpot As System.Drawing.Color
        Public startFieldType As Integer
    End Structure

    Private Structure AFP2DC_GOCAstate
        Public winLeft As Integer
        Public winRight As Integer
        Public winTop As Integer
        Public winBottom As Integer
        Public winDPIx As Integer
        Public winDPIy As Integer
        Public winCurrPosX As Integer
        Public winCurrPosY As Integer
        Public arcEndMajorX As Integer
        Public arcEndMajorY As Integer
        Public arcEndMinorX As Integer
        Public arcEndMinorY As Integer
        Public MixTypeCharFG As Integer
        Public MixTypeImageFG As Integer
        Public MixTypeMarkerFG As Integer
        Public MixTypePatternFG As Integer
        Public MixTypeCharBG As Integer
        Public MixTypeImageBG As Integer
        Public MixTypeMarkerBG As Integer
        Public MixTypePatternBG As Integer
        Public charAngleX As Integer
        Public charAngleY As Integer
        Public charCellWidth As Double
        Public charCellHeight As Double
        Public charDirection As Integer
        Public charPrecision As Integer
        Public charCharacterSet As Integer
        Public charShearDivisor As Integer
        Public charShearDividend As Integer
        Public currPenColor As Integer
        Public currBrushColor As Integer
        Public currAreaActive As Boolean
        Public currAreaDrawBorder As Boolean
        Public currAreaFillInside As Boolean
        Public currAreaFillMode_Alternate As Boolean
        Public currImageActive As Boolean
        Public imgWidth As Integer
        Public imgHeight As Integer
        Public imgCurrPosY As Integer
        Public imgOriginX As Integer
        Public imgOriginY As Integer
        Public lineWidth As Double
        Public lineType As Integer
        Public lineEnd As Integer
        Public lineJoin As Integer
        Public markCellWidth As Integer
        Public markCellHeight As Integer
        Public markPrecision As Integer
        Public markMarkerSet As Integer
        Public markSymbol As Integer
        Public patPatternSet As Integer
        Public patSymbol As Integer
        Public patHatch As Integer
    End Structure

    Private Structure AFP2DC_ImageState
        Public ImageWidth As Integer
        Public ImageHeight As Integer
        Public imageDPIx As Integer
        Public imageDPIy As Integer
        Public OutputWidth As Integer
        Public OutputHeight As Integer
        Public Xposition As Integer
        Public Yposition As Integer
        Public EncodingType As Integer
        Public ColorRGB As Integer
        Public DataOffsetArray() As Long
        Public DataOffsetCount As Integer
        Public DataSizeArray() As Integer
        Public DataSizeCount As Integer
    End Structure

    Public Structure AFP2DC_InstalledFont
        Public FontFileName1 As String
        Public FontFileName2 As String
        Public FontFamilyNameOriginal As String
        Public FontFamilyNameInstalled As String
    End Structure

    Private Structure AFP2DC_PTOCAstate
        Public SupressionEnabled As Boolean
        Public tempBLoffset As Integer
        Public ILposition As Double
        Public BLposition As Double
        Public ILRotation As Integer
        Public BLrotation As Integer
        Public ILmargin As Integer
        Public BLincrement As Integer
        Public FontNumber As Integer
        Public ColorRGB As Integer
        Public VarSpaceInc As Integer
        Public CharIncAdjust As Integer
        Public UL_Enabled As Boolean
        Public UL_BypassRMI As Boolean
        Public UL_BypassAMI As Boolean
        Public UL_BypassSpace As Boolean
        Public OS_Enabled As Boolean
        Public OS_BypassRMI As Boolean
        Public OS_BypassAMI As Boolean
        Public OS_BypassSpace As Boolean
        Public OS_CharVal As Integer
        Public LND_OffsetIL As Integer
        Public LND_OffsetBL As Integer
        Public LND_OrientIL As Integer
        Public LND_OrientBL As Integer
    End Structure

    Private Structure AFP2DC_PageState
        Public pageWidth As Integer
        Public pageHeight As Integer
        Public PageDPIx As Integer
        Public PageDPIy As Integer
        Public Xposition As Integer
        Public Yposition As Integer
        Public MCF_CFarray() As String
        Public MCF_CFcount As Integer
        Public MCF_CParray() As String
        Public MCF_CPcount As Integer
        Public MCF_CSarray() As String
        Public MCF_CScount As Integer
    End Structure

    ''' <summary>
    ''' One image-cache slot. In AFP2DC_GDIplus_CachedImages_Unload, a resOffset above 0 marks a
    ''' slot holding an image, and -1 marks one that was released.
    ''' </summary>
    Private Structure AFP2DC_cachedImage
        Public resOffset As Long
        Public resImage As System.Drawing.Image
        Public resTimesUsed As Integer
    End Structure

    Private Structure AFPchar
        Public aSpace As Integer
        Public bSpace As Integer
        Public cSpace As Integer
        Public BLoffset As Integer
        Public Increment As Integer
        Public Offset As Long
        Public BitsPerRow As Integer
        Public NumRows As Integer
        Public NumCols As Integer
        Public CharName As String
        Public Ascender As Integer
        Public Descender As Integer
        Public charData() As Byte
        Public charDataLen As Integer
        Public cpIndex As Integer
    End Structure

    ''' <summary>
    ''' Font record passed through the page loop as fileFontMap. InstalledFontInfo holds the same
    ''' file-name and family fields that AFP2DC_UnloadOutlines reads when it removes installed
    ''' outlines.
    ''' </summary>
    Private Structure AFPfont
        Public internalID As String
        Public fntFontName As String
        Public TypeFaceName As String
        Public CF_FileName As String
        Public CP_FileName As String
        Public CS_FileName As String
        Public Chars() As AFPchar
        Public CharRotation As Integer
        Public DefaultCharVal As Integer
        Public SpaceCharVal As Integer
        Public SpaceCharInc As Integer
        Public ULpos As Integer
        Public ULwidth As Double
        Public dpiX As Integer
        Public dpiY As Integer
        Public MaxW As Integer
        Public MaxH As Integer
        Public fntTechnology As Byte
        Public NominalVSize As Single
        Public outlineVSize As Integer
        Public outlineHScale As Integer
        Public FNGoffsets() As Integer
        Public FNGoffsetCount As Integer
        Public mcfOutlinePointSize As Double
        Public dbcsSection As Integer
        Public InstalledFontInfo As AFP2DC_InstalledFont
        Public IsTTFobjectResource As Boolean
    End Structure

End Class
