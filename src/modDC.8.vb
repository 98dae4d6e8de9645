' Converts single colours between RGB, YCbCr, CMYK and CMY, measures text through GDI font
' handles, and saves the bitmap selected into a device context to a file or stream. The encoding
' format comes from the file extension or from an ImageFormat. The bar-graph builder measures
' every label with TTF_GetTextDimensions to lay out a plot area, then draws grid, bars, frame and
' labels into a new 24-bit DC. It hands that layout back through optional ByRef arguments, which
' the dot graph reads after calling it with all-zero values. The stream builder encodes the
' finished DC through hDC_SaveToStream and destroys it afterwards. The save routines wrap the DC's
' current bitmap with Bitmap.FromHbitmap, so the caller must have a bitmap selected into the DC.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports System.Drawing.Imaging
Imports System.IO

Partial Module modDC

    '******************************************************
    'function Name: Color_RGB_2_YCbCr
    'Purpose:       Convert a color from RGB to YCbCr
    'Parameters:    Rvalue: the value of the red component in RGB color space
    '               Gvalue: the value of the green component in RGB color space
    '               Bvalue: the value of the blue component in RGB color space
    '               yValue:   the value of the luminance component in YCbCr color space
    '               CbValue:  the value of the blue-difference component in YCbCr color space
    '               CrValue:  the value of the red-difference component in YCbCr color space
    'Comments：       See a RGB to YCbCr comparison table in Joint Photographic Experts Group
    '******************************************************
    Public Sub Color_RGB_2_YCbCr(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer, ByRef yValue As Double, Optional ByRef CbValue As Double = 0, Optional ByRef CrValue As Double = 0)
        ' The Y weights sum to exactly 1.0, so white RGB(255,255,255) gives Y 255. The Cb and Cr
        ' weights each sum to zero, so white gives Cb = Cr = 128, the neutral midpoint.
        yValue = Rvalue * 0.2989 + Gvalue * 0.5866 + Bvalue * 0.1145
        CbValue = -0.1687 * Rvalue - 0.3313 * Gvalue + 0.5 * Bvalue + 128
        CrValue = 0.5 * Rvalue - 0.4187 * Gvalue - 0.0813 * Bvalue + 128

        ' The clamps catch inputs outside 0-255 and edge results such as pure blue RGB(0,0,255),
        ' whose Cb works out to 127.5 + 128 = 255.5 and is cut to 255.
        If yValue > 255 Then yValue = 255
        If CbValue > 255 Then CbValue = 255
        If CrValue > 255 Then CrValue = 255

        If yValue < 0 Then yValue = 0
        If CbValue < 0 Then CbValue = 0
        If CrValue < 0 Then CrValue = 0

    End Sub 'YCbCr

    '******************************************************
    'function Name: Color_CMYK100_2_RGB
    'Purpose:       Convert an image from CMYK format to RGB format with scale of 0 - 100
    'Parameters:    Cvalue: cyan value to be converted as a 8 bit bitmap
    '               Mvalue: magenta value
    '               yValue: yellow value to be converted as a 8 bit bitmap
    '               Kvalue: black value
    '               Rvalue: red component in RGB color
    '               Gvalue: green component in RGB color
    '               Bvalue: blue component in RGB color
    'Comments:      CMYK scale is 0-100
    '******************************************************
    Sub Color_CMYK100_2_RGB(ByRef Cvalue As Integer, ByRef Mvalue As Integer, ByRef yValue As Integer, ByRef Kvalue As Integer, ByRef Rvalue As Double, ByRef Gvalue As Double, ByRef Bvalue As Double)
        ' The factor is the share of light the black ink leaves. Each channel is (FW_THIN minus
        ' its ink) times that factor, rounded to a whole number by CInt and then rescaled by
        ' 255/100; only values above 255 are capped.
        Dim blkMaxOriginal As Double = (FW_THIN - Kvalue) / 100
        Rvalue = CInt((FW_THIN - Cvalue) * blkMaxOriginal)
        Gvalue = CInt((FW_THIN - Mvalue) * blkMaxOriginal)
        Bvalue = CInt((FW_THIN - yValue) * blkMaxOriginal)
        Rvalue = Rvalue * 255 / 100
        Gvalue = Gvalue * 255 / 100
        Bvalue = Bvalue * 255 / 100
        If Rvalue > 255 Then Rvalue = 255
        If Gvalue > 255 Then Gvalue = 255
        If Bvalue > 255 Then Bvalue = 255
    End Sub

    '******************************************************
    'function Name: Color_CMYK_2_RGB
    'Purpose:       Convert an image from CMYK format to RGB format with scale of 0 - 255
    'Parameters:    Cvalue: cyan value to be converted as a 8 bit bitmap
    '               Mvalue: magenta value
    '               yValue: yellow value to be converted as a 8 bit bitmap
    '               Kvalue: black value
    '               Rvalue: red component in RGB color
    '               Gvalue: green component in RGB color
    '               Bvalue: blue component in RGB color
    'Comments:      CMYK scale is 0-255
    '******************************************************
    Sub Color_CMYK_2_RGB(ByVal Cvalue As Integer, ByVal Mvalue As Integer, ByVal yValue As Integer, ByVal Kvalue As Integer, ByRef Rvalue As Byte, ByRef Gvalue As Byte, ByRef Bvalue As Byte)
        ' The factor is the fraction of light left after black. With C=0 and K=128 it is 127/255,
        ' so R = CByte(255 * 127/255) = 127. There is no clamp, so an ink above 255 makes a
        ' negative product and CByte throws OverflowException.
        Dim blkMaxOriginal As Double = (255 - Kvalue) / 255
        Rvalue = CByte((255 - Cvalue) * blkMaxOriginal)
        Gvalue = CByte((255 - Mvalue) * blkMaxOriginal)
        Bvalue = CByte((255 - yValue) * blkMaxOriginal)
    End Sub

    ''' <summary>
    ''' Each channel is 255 minus its ink, for example C=55 gives R=200. Nothing is clamped, so
    ''' out-of-range inks pass straight through as out-of-range channels.
    ''' </summary>
    Public Sub Color_CMY_2_RGB(ByVal Cvalue As Integer, ByVal Mvalue As Integer, ByVal yValue As Integer, ByRef Rvalue As Integer, ByRef Gvalue As Integer, ByRef Bvalue As Integer)
        '* inverse of RGB
        '* black ( CMY (1.0, 1.0, 1.0) is RGB (0,0,0) ).
        '* ref: http://www.easyrgb.com/math.php?MATH=M12#text12
        Rvalue = 255 - Cvalue
        Gvalue = 255 - Mvalue
        Bvalue = 255 - yValue
    End Sub


   ''' <summary>
   ''' Measures ttfText in the given .NET Font by turning it into a GDI font handle. That handle is
   ''' selected into a memory DC compatible with the screen, measured with GetTextExtentPoint32, and
   ''' freed before the size is unpacked.
   ''' </summary>
   Public Sub TTF_GetTextDimensions(ByVal ttfText As String, ByVal txtFont As Font, ByRef ttfTextWidth As Integer, ByRef ttfTextHeight As Integer)
      '=== this is for when you have a .NET Font Object to work with ===
      ' needs to convert font into a Handle to a HFont first
      Dim newFont As IntPtr, oldFont As IntPtr, objFont As IntPtr, tmpDC As IntPtr
      ' sizeRec receives the width and height written by the measuring call. UDT_InitSIZE prepares
      ' it beforehand and UDT_GetSIZE_Info unpacks it at the end.
      Dim sizeRec(0) As Byte
      newFont = txtFont.ToHfont()
      UDT_InitSIZE(sizeRec)
      tmpDC = CreateCompatibleDC(IntPtr.Zero)
      ' objFont keeps the font the fresh DC had before, so it can be selected back before the DC
      ' is deleted.
      objFont = SelectObject(tmpDC, newFont)
      ' The extent comes back in logical units, which are pixels in a new memory DC's default
      ' mapping mode. Len counts characters, not bytes.
      GetTextExtentPoint32_NoUDT(tmpDC, ttfText, Len(ttfText), sizeRec)
      ' Selecting the original font back returns the font it replaces, which is newFont. oldFont
      ' therefore holds the ToHfont handle, and DeleteObject frees it while it is no longer
      ' selected.
      oldFont = SelectObject(tmpDC, objFont)
      Call DeleteObject(oldFont) 'clean up allocated memory
      Call DeleteDC(tmpDC)  'clean up allocated memory
      ' Safe after the DC is gone, because the measuring call has already written the size into
      ' sizeRec.
      UDT_GetSIZE_Info(sizeRec, ttfTextWidth, ttfTextHeight)
   End Sub

   Public Sub TTF_GetTextDimensions(ByVal ttfText As String, ByVal ttfFontName As String, ByVal ttfPtSize As Integer, ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean, ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean, ByRef ttfTextWidth As Integer, ByRef ttfTextHeight As Integer)
      '=== For when you only have a font name, and not a real .NET Font Object ===
      Dim fObj As IntPtr, tmpDC As IntPtr        '--- font handle
      Dim fObj_New As IntPtr, fObj_Old As IntPtr
      Dim RetArr() As Byte              '--- return values from the GetTextExtentPoint32 API call
      Dim FW_nWeight As Integer           '--- font weight (FW_NORMAL=400, FW_BOLD=700)

      ' The Bold flag alone picks the weight, so only two weights are ever requested.
      If ttfBold Then FW_nWeight = FW_BOLD Else FW_nWeight = FW_NORMAL
      ' A GDI face name holds at most 32 characters including its terminator, so longer names are
      ' cut to 31 before the null is appended.
      If Len(ttfFontName) > 31 Then ttfFontName = Left$(ttfFontName, 31)

      ' ttfPtSize goes in unchanged as a positive height, which CreateFont treats as a cell height
      ' in logical units. Results therefore scale with that number and are not converted from
      ' points.
      fObj_New = CreateFont(ttfPtSize, 0, 0, _
                            0, FW_nWeight, _
                            ttfItalic, ttfULine, _
                            ttfStrike, 1, 0, _
                            0, 0, 0, _
                            ttfFontName & vbNullChar)
      ReDim RetArr(0)
      Call UDT_InitSIZE(RetArr)

      tmpDC = CreateCompatibleDC(IntPtr.Zero)
      fObj_Old = SelectObject(tmpDC, fObj_New)

      Call GetTextExtentPoint32_NoUDT(tmpDC, ttfText, Len(ttfText), RetArr)

      ' Selecting the saved font back hands fObj_New out into fObj, so the created font is no
      ' longer selected into the DC when it is deleted.
      fObj = SelectObject(tmpDC, fObj_Old)
      Call DeleteObject(fObj)
      Call DeleteDC(tmpDC)
      Call DeleteObject(fObj_New)

      ' Width and height are copied out of RetArr only after every GDI object has been released.
      Call UDT_GetSIZE_Info(RetArr, ttfTextWidth, ttfTextHeight)

   End Sub

   ''' <summary>
   ''' Same measurement as the font-name overload, for text held as bytes. Only the first
   ''' ttfTextLength bytes are turned into characters, one byte each, through ArrayB_GetString.
   ''' </summary>
   Public Sub TTF_GetTextDimensions_Bytes(ByRef ttfTextBytes() As Byte, ByVal ttfTextLength As Integer, ByVal ttfFontName As String, ByVal ttfPtSize As Integer, ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean, ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean, ByRef ttfTextWidth As Integer, ByRef ttfTextHeight As Integer)
      '=== For when you only have a font name, and not a real .NET Font Object ===
      Dim fObj As IntPtr, tmpDC As IntPtr        '--- font handle
      Dim fObj_New As IntPtr, fObj_Old As IntPtr
      Dim RetArr() As Byte              '--- return values from the GetTextExtentPoint32 API call
      Dim FW_nWeight As Integer           '--- font weight (FW_NORMAL=400, FW_BOLD=700)
      Dim ttfText As String

      ' If ttfTextLength runs past the end of the array, ArrayB_GetString returns only the
      ' characters it could read, so the measured width covers just those.
      ttfText = ArrayB_GetString(ttfTextBytes, 0, ttfTextLength)

      If ttfBold Then FW_nWeight = FW_BOLD Else FW_nWeight = FW_NORMAL
      If Len(ttfFontName) > 31 Then ttfFontName = Left$(ttfFontName, 31)

      fObj_New = CreateFont(ttfPtSize, 0, 0, _
                            0, FW_nWeight, _
                            ttfItalic, ttfULine, _
                            ttfStrike, 1, 0, _
                            0, 0, 0, _
                            ttfFontName & vbNullChar)
      ReDim RetArr(0)
      Call UDT_InitSIZE(RetArr)

      tmpDC = CreateCompatibleDC(IntPtr.Zero)
      fObj_Old = SelectObject(tmpDC, fObj_New)

      Call GetTextExtentPoint32_NoUDT(tmpDC, ttfText, Len(ttfText), RetArr)

      ' The swap returns the created font into fObj, which is then freed once it is no longer
      ' selected.
      fObj = SelectObject(tmpDC, fObj_Old)
      Call DeleteObject(fObj)
      Call DeleteDC(tmpDC)

      Call UDT_GetSIZE_Info(RetArr, ttfTextWidth, ttfTextHeight)

   End Sub
   ''' <summary>
   ''' Repeats patternBytes from byteArrayStartPos up to byteArrayLen, doubling the filled run on
   ''' each pass. Example: length 10, start 0, pattern "AB" copies AB, then 2, 4 and finally the 2
   ''' bytes left over, giving ABABABABAB.
   ''' </summary>
   Private Sub ArrayB_PatternFill(ByRef byteArray() As Byte, ByVal byteArrayLen As Integer, ByVal byteArrayStartPos As Integer, ByRef patternBytes() As Byte, ByVal patternBytesLen As Integer)
      Dim startPos As Integer
      Dim copyLen As Integer
      Dim i As Integer
      startPos = byteArrayStartPos
      copyLen = patternBytesLen
      ' A start at or past the end fills nothing.
      If startPos >= byteArrayLen Then Exit Sub
      ' When one copy of the pattern already reaches the end, only the part that fits is copied,
      ' and there is no repeating.
      If (startPos + copyLen) >= byteArrayLen Then
         copyLen = byteArrayLen - startPos
         Array.Copy(patternBytes, 0, byteArray, startPos, copyLen)
         Exit Sub
      End If

      Array.Copy(patternBytes, 0, byteArray, byteArrayStartPos, patternBytesLen)
      startPos += patternBytesLen
      ' i tracks how many bytes from byteArrayStartPos are filled so far, always a whole number of
      ' pattern copies, and each pass copies that whole block forward.
      i = patternBytesLen
      Do
         copyLen = i
         If (startPos + copyLen) >= byteArrayLen Then copyLen = byteArrayLen - startPos
         ' The source begins at byteArrayStartPos and the destination i bytes later, with copyLen
         ' no larger than i. The two ranges therefore never overlap.
         Buffer.BlockCopy(byteArray, byteArrayStartPos, byteArray, startPos, copyLen)
         startPos += copyLen
         If startPos >= byteArrayLen Then Exit Do
         i += copyLen
      Loop
   End Sub
   ''' <summary>
   ''' Builds a String of strLength characters, one per byte starting at strStartPos, with Chr
   ''' mapping byte values above 127 through the system ANSI code page.
   ''' </summary>
   Friend Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
      Dim i As Integer
      ' Zero or negative lengths return an empty string without touching the array.
      If strLength < 1 Then Return ""
      ArrayB_GetString = New String(vbNullChar, strLength)
      ' A failed read, such as an index past the end of byteArray, jumps to L0 instead of raising.
      ' Example: a 3-byte array read from position 1 for 5 characters converts 2 characters and
      ' then fails.
      On Error GoTo L0
      For i = 1 To strLength
         Mid$(ArrayB_GetString, i, 1) = Chr(byteArray(strStartPos + i - 1))
      Next
      Exit Function
L0:
      ' Keeps the i - 1 characters converted before the failure, or returns an empty string if the
      ' first read failed.
      If i > 1 Then ArrayB_GetString = Left$(ArrayB_GetString, i - 1) Else ArrayB_GetString = ""
      Exit Function
   End Function

   ''' <summary>
   ''' Saves the current contents of the screen's device context to imgFileName. The format is
   ''' chosen from the last four characters of the name, and BMP is used for any extension it does
   ''' not recognise.
   ''' </summary>
   Public Sub ScreenShot_CaptureToFile(ByVal imgFileName As String)
      Dim retDC As IntPtr, retHBMP As IntPtr        '--- screen dc handle/screen bitmap handle
      Dim retBMP As System.Drawing.Bitmap               '--- screen bitmap container object
      Dim fileExt As String                      '--- image file format
      Dim fileFormat As ImageFormat           '--- save image as ...

      ' A zero window handle asks for the DC of the whole screen, which must be given back with
      ' ReleaseDC.
      retDC = GetDC(IntPtr.Zero)                   '--- get screen DC (device context)
      retHBMP = GetCurrentObject(retDC, OBJ_BITMAP)        '--- get screen bitmap handle
      retBMP = System.Drawing.Bitmap.FromHbitmap(retHBMP)    '--- create new Bitmap object with Screen bitmap handle
      ' Only four characters are compared, so "shot.jpeg" yields "JPEG" and is saved as BMP.
      fileExt = UCase(Right$(imgFileName, 4))             '--- file extension determines file format
      fileFormat = ImageFormat.Bmp
      Select Case fileExt
         Case ".JPG"
            fileFormat = ImageFormat.Jpeg
         Case ".PNG"
            fileFormat = ImageFormat.Png
         Case ".GIF"
            fileFormat = ImageFormat.Gif
         Case ".BMP"
            fileFormat = ImageFormat.Bmp
      End Select
      ' Finally disposes the bitmap and releases the screen DC even if Save throws; the exception
      ' still reaches the caller.
      Try
      retBMP.Save(imgFileName, fileFormat)   '--- save file
      Finally
    retBMP.Dispose()
    Call ReleaseDC(IntPtr.Zero, retDC)               '--- release screen dc handle
      End Try
    retBMP = Nothing
   End Sub

    ''' <summary>
    ''' Writes the bitmap selected into imageDC to a file whose extension picks the encoder. It
    ''' returns False only when the DC has no bitmap, and failures from saving propagate as
    ''' exceptions. Unlike the screenshot routine, an unknown extension falls back to PNG.
    ''' </summary>
    Public Function hDC_SaveToFile(ByVal imageDC As IntPtr, ByVal imgFileName As String, Optional ByVal imageDPIx As Integer = 0,
        Optional ByVal imageDPIy As Integer = 0) As Boolean
        Dim retHBMP As IntPtr  '--- screen bitmap handle
        Dim retBMP As System.Drawing.Bitmap '--- screen bitmap container object
        Dim fileExt As String  '--- image file format
        Dim fileFormat As ImageFormat '--- save image as ...

        retHBMP = hDC_GetHBitMap(imageDC)           '--- get bitmap handle from DC

        If retHBMP = IntPtr.Zero Then
            Return False
        End If

        retBMP = System.Drawing.Bitmap.FromHbitmap(retHBMP)    '--- create new Bitmap object with Screen bitmap handle

        ' The resolution is stamped only when both DPI values are non-zero; passing one alone
        ' leaves the bitmap's own resolution.
        If imageDPIx <> 0 And imageDPIy <> 0 Then
            retBMP.SetResolution(imageDPIx, imageDPIy)  'set DPI
        End If

        fileExt = UCase(Right$(imgFileName, 4))             '--- file extension determines file format
        Dim CodecInfoList As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        Dim imgEncoder As ImageCodecInfo = Nothing
        Dim myEncoderParameters As New EncoderParameters()
        Dim i As Integer
        ' useWPF is fixed False here, so JPEG output goes through the GDI+ encoder with an
        ' explicit quality.
        Dim useWPF As Boolean = False
        ' The JPEG quality level is taken from the FW_THIN constant.
        Dim jpgQuality As Integer = FW_THIN

        fileFormat = ImageFormat.Png
        Select Case fileExt
            Case ".JPG"

                If useWPF Then
                    Dim bi As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBitmap(retBMP)
                    ' The WPF path converts the image to 32-bit CMYK before encoding, so the
                    ' resulting JPEG holds CMYK rather than RGB data.
                    Dim bisrc As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ChangeFormat(bi, System.Windows.Media.PixelFormats.Cmyk32)
                    Dim ms1 As MemoryStream

                    ms1 = BitmapImage2JPEGbytes(bisrc, jpgQuality, 0)

                    Dim jpgBytes(ms1.Length - 1) As Byte
                    ms1.Position = 0
                    ms1.Read(jpgBytes, 0, jpgBytes.Length)
                    ms1.Close()
                    ms1.Dispose()
                    File.WriteAllBytes(imgFileName, jpgBytes)
                    bisrc = Nothing
                    bi = Nothing
                    Exit Select

                Else
                    fileFormat = ImageFormat.Jpeg

                    ' The JPEG encoder is found by MIME type among the encoders installed with
                    ' GDI+.
                    For i = 0 To CodecInfoList.Length - 1
                        If CodecInfoList(i).MimeType = "image/jpeg" Then
                            imgEncoder = CodecInfoList(i)
                            Exit For
                        End If
                    Next

                    ' A parameterless EncoderParameters holds one slot, which is enough for the
                    ' single quality setting.
                    myEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, jpgQuality)
                    retBMP.Save(imgFileName, imgEncoder, myEncoderParameters)
                    myEncoderParameters.Dispose()
                    CodecInfoList = Nothing
                    imgEncoder = Nothing
                End If

            Case ".PNG"
                fileFormat = ImageFormat.Png
                retBMP.Save(imgFileName, fileFormat)   '--- save file
            Case ".GIF"
                fileFormat = ImageFormat.Gif
                retBMP.Save(imgFileName, fileFormat)   '--- save file
            Case ".BMP"
                fileFormat = ImageFormat.Bmp
                retBMP.Save(imgFileName, fileFormat)   '--- save file

            ' TIFF output is made bilevel. The source is redrawn into a 1-bit DC and then saved
            ' with CCITT Group 4 compression, which only takes 1-bit images.
            Case ".TIF"
                fileFormat = ImageFormat.Tiff

                Dim tifHDC, tifHBMP As IntPtr '--- tiff DC handle/tiff bitmap handle
                Dim tblColors(1) As Int32

                ' Palette index 0 is black and index 1 is white, so the 1-bit image maps its two
                ' values to those colours.
                tblColors(1) = RGB(255, 255, 255)
                tblColors(0) = 0

                ' The temporary DC matches the source's size, uses that two-entry table, and gets
                ' white as the last argument. It belongs to this routine and is destroyed in the
                ' Finally below.
                tifHDC = hDC_Create_WithColorTable(retBMP.Width, retBMP.Height, 1, tblColors, RGB(255, 255, 255))
                ' The -1 extents request the whole source. SRCAND combines each source pixel with
                ' the white destination by a bitwise AND.
                hDC_CopySection_InTiles(imageDC, tifHDC, 0, 0, -1, -1, 0, 0, -1, -1, False, False, SRCAND, -1)

                tifHBMP = hDC_GetHBitMap(tifHDC)           '--- get bitmap handle from DC
                Dim tifBMP As System.Drawing.Bitmap
                tifBMP = Bitmap.FromHbitmap(tifHBMP)    '--- create new Bitmap object with Screen bitmap handle

                If imageDPIx <> 0 And imageDPIy <> 0 Then
                    tifBMP.SetResolution(imageDPIx, imageDPIy)  'set DPI
                End If

                For i = 0 To CodecInfoList.Length - 1
                    If CodecInfoList(i).MimeType = "image/tiff" Then
                        imgEncoder = CodecInfoList(i)
                        Exit For
                    End If
                Next

                ' The parameter array is grown to two slots, one for colour depth and one for
                ' compression.
                ReDim myEncoderParameters.Param(1)
                myEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 1)
                myEncoderParameters.Param(1) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, EncoderValue.CompressionCCITT4)
                ' If saving fails, retBMP is disposed here because the normal disposal further
                ' down is skipped by the rethrow. Finally frees the TIFF bitmap and the temporary
                ' DC on both paths.
                Try
                    tifBMP.Save(imgFileName, imgEncoder, myEncoderParameters)
                Catch
                    retBMP.Dispose()
                    Throw
                Finally
                    tifBMP.Dispose()
                    hDC_Destroy(tifHDC)
                End Try
                myEncoderParameters.Dispose()
                CodecInfoList = Nothing
                imgEncoder = Nothing

                tifBMP = Nothing

            ' Any other extension, including a missing one, is written as PNG.
            Case Else
                fileFormat = ImageFormat.Png
                retBMP.Save(imgFileName, fileFormat)   '--- save file

        End Select

        retBMP.Dispose()
        retBMP = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Same encoding rules as hDC_SaveToFile: JPEG with an explicit quality, TIFF reduced to 1-bit
    ''' CCITT4, anything else through the default encoder. The result is written to imgIOstream
    ''' instead of a file, and the stream is left open for the caller.
    ''' </summary>
    Public Function hDC_SaveToStream2(ByVal imageDC As IntPtr, ByVal imgIOstream As Stream, ByVal imgFormat As ImageFormat, Optional ByVal imageDPIx As Integer = 0,
        Optional ByVal imageDPIy As Integer = 0) As Boolean
        Dim retHBMP As IntPtr  '--- screen bitmap handle
        Dim retBMP As System.Drawing.Bitmap '--- screen bitmap container object

        retHBMP = hDC_GetHBitMap(imageDC)           '--- get bitmap handle from DC

        If retHBMP = IntPtr.Zero Then
            Return False
        End If

        retBMP = System.Drawing.Bitmap.FromHbitmap(retHBMP)    '--- create new Bitmap object with Screen bitmap handle

        If imageDPIx <> 0 And imageDPIy <> 0 Then
            retBMP.SetResolution(imageDPIx, imageDPIy)  'set DPI
        End If

        Dim CodecInfoList As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        Dim imgEncoder As ImageCodecInfo = Nothing
        Dim myEncoderParameters As New EncoderParameters()
        Dim i As Integer
        Dim useWPF As Boolean = False
        Dim jpgQuality As Integer = FW_THIN

        ' Is compares object identity, so only the shared ImageFormat.Jpeg and ImageFormat.Tiff
        ' instances take the special branches. An equal format built from its Guid goes to the
        ' plain Save.
        If imgFormat Is ImageFormat.Jpeg Then

                If useWPF Then
                    Dim bi As System.Windows.Media.Imaging.BitmapImage = BitmapImage_FromBitmap(retBMP)
                    Dim bisrc As System.Windows.Media.Imaging.BitmapSource = BitmapImage2BitmapImage_ChangeFormat(bi, System.Windows.Media.PixelFormats.Cmyk32)
                    Dim ms1 As MemoryStream

                    ms1 = BitmapImage2JPEGbytes(bisrc, jpgQuality, 0)

                    Dim jpgBytes(ms1.Length - 1) As Byte
                    ms1.Position = 0
                    ms1.Read(jpgBytes, 0, jpgBytes.Length)
                    ms1.Close()
                    ms1.Dispose()
                    ' This path rewinds the stream and writes from the start, overwriting any
                    ' earlier content.
                    imgIOstream.Position = 0
                    imgIOstream.Write(jpgBytes, 0, jpgBytes.Length)
                    bisrc = Nothing
                    bi = Nothing
                Else

                imgFormat = ImageFormat.Jpeg

                    For i = 0 To CodecInfoList.Length - 1
                        If CodecInfoList(i).MimeType = "image/jpeg" Then
                            imgEncoder = CodecInfoList(i)
                            Exit For
                        End If
                    Next

                    myEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, jpgQuality)
                    retBMP.Save(imgIOstream, imgEncoder, myEncoderParameters)
                    myEncoderParameters.Dispose()
                    CodecInfoList = Nothing
                    imgEncoder = Nothing
                End If
        ElseIf imgFormat Is ImageFormat.Tiff Then

                Dim tifHDC, tifHBMP As IntPtr '--- tiff DC handle/tiff bitmap handle
                Dim tblColors(1) As Int32

                tblColors(1) = RGB(255, 255, 255)
                tblColors(0) = 0

                tifHDC = hDC_Create_WithColorTable(retBMP.Width, retBMP.Height, 1, tblColors, RGB(255, 255, 255))
                hDC_CopySection_InTiles(imageDC, tifHDC, 0, 0, -1, -1, 0, 0, -1, -1, False, False, SRCAND, -1)

                tifHBMP = hDC_GetHBitMap(tifHDC)           '--- get bitmap handle from DC
                Dim tifBMP As System.Drawing.Bitmap
                tifBMP = Bitmap.FromHbitmap(tifHBMP)    '--- create new Bitmap object with Screen bitmap handle

                If imageDPIx <> 0 And imageDPIy <> 0 Then
                    tifBMP.SetResolution(imageDPIx, imageDPIy)  'set DPI
                End If

                For i = 0 To CodecInfoList.Length - 1
                    If CodecInfoList(i).MimeType = "image/tiff" Then
                        imgEncoder = CodecInfoList(i)
                        Exit For
                    End If
                Next

                ReDim myEncoderParameters.Param(1)
                myEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 1)
            myEncoderParameters.Param(1) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, EncoderValue.CompressionCCITT4)
                ' On failure retBMP is disposed before the exception is rethrown, and Finally
                ' releases the TIFF bitmap and temporary DC either way.
                Try
                    tifBMP.Save(imgIOstream, imgEncoder, myEncoderParameters)
                Catch
                    retBMP.Dispose()
                    Throw
                Finally
                    tifBMP.Dispose()
                    hDC_Destroy(tifHDC)
                End Try
                myEncoderParameters.Dispose()
                CodecInfoList = Nothing
                imgEncoder = Nothing

                tifBMP = Nothing
        Else
            ' Other formats use the GDI+ default encoder settings, with no quality or depth
            ' parameters.
            retBMP.Save(imgIOstream, imgFormat)

        End If

        retBMP.Dispose()
        retBMP = Nothing

        Return True

    End Function

    ''' <summary>
    ''' The plain variant: it wraps the DC's current bitmap and saves it with the format's default
    ''' encoder, with no JPEG quality setting and no TIFF conversion. The graph stream builder uses
    ''' this one.
    ''' </summary>
    Public Function hDC_SaveToStream(ByVal imageDC As IntPtr, ByVal imgIOstream As Stream, ByVal imgFormat As ImageFormat, Optional ByVal imageDPIx As Integer = 0,
        Optional ByVal imageDPIy As Integer = 0) As Boolean
        Dim retHBMP As IntPtr  '--- screen bitmap handle
        Dim retBMP As System.Drawing.Bitmap '--- screen bitmap container object

        retHBMP = GetCurrentObject(imageDC, OBJ_BITMAP)        '--- get screen bitmap handle

        If retHBMP = IntPtr.Zero Then
            Return False
        End If

        retBMP = System.Drawing.Bitmap.FromHbitmap(retHBMP)    '--- create new Bitmap object with Screen bitmap handle

        If imageDPIx <> 0 And imageDPIy <> 0 Then
            retBMP.SetResolution(imageDPIx, imageDPIy)  'set DPI
        End If

        retBMP.Save(imgIOstream, imgFormat)   '--- save file
        retBMP.Dispose()
        retBMP = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Returns the bitmap currently selected into the DC, or zero when there is none, which the
    ''' save routines treat as failure.
    ''' </summary>
    Public Function hDC_GetHBitMap(ByVal hDC As IntPtr) As IntPtr
        hDC_GetHBitMap = GetCurrentObject(hDC, OBJ_BITMAP)        '--- get bitmap handle from DC
    End Function

    ''' <summary>
    ''' Returns a 24-bit DC that the caller owns and must release with hDC_Destroy. valValues needs
    ''' numHorzElements * horzNumValsPerElement entries and valColors needs horzNumValsPerElement
    ''' entries. Colours are RGB values.
    ''' The ret arguments give the plot area that the bars are drawn in.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String,
                                                                ByVal vertValMAX As Integer, ByVal vertValMIN As Integer,
                                                                ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double,
                                                                ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer,
                                                                ByRef labelFont As Font, ByVal labelFontColor As Integer,
                                                                ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer,
                                                                Optional ByRef retBarGraphStartX As Integer = 0, Optional ByRef retBarGraphStartY As Integer = 0,
                                                                Optional ByRef retImgBarGraphH As Integer = 0, Optional ByRef retBarWidthGraduation As Double = 0) As IntPtr
        'colors in 24 bit format: &HRRGGBB. Create just like ordinary RGB(r,gr,b)

        Dim cancelProcess As Boolean = False


        ' The returned DC is created here and filled with the background colour. Everything below
        ' draws into it.
        Dim imgDC As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)

        Dim ttfText As String
        ttfText = "W"
        Dim ttfFontName As String = labelFont.Name
        Dim ttfPtSize As Integer = labelFont.SizeInPoints
        Dim ttfBold As Boolean = labelFont.Bold
        Dim ttfItalic As Boolean = labelFont.Italic
        Dim ttfULine As Boolean = labelFont.Underline
        Dim ttfStrike As Boolean = labelFont.Strikeout

        Dim ttfTextHeight As Integer

        ' Height of "W" in the label font. The width argument is a literal, so that result is
        ' discarded, and the loops below overwrite ttfTextHeight.
        TTF_GetTextDimensions(ttfText, ttfFontName, ttfPtSize, ttfBold, ttfItalic, ttfULine, ttfStrike, 0, ttfTextHeight)

        Dim i As Integer = 0
        Dim maxGraphValueWidth As Integer = 0
        Dim maxGraphValueHeight As Integer = 0
        Dim maxLabelWidth As Integer = 0
        Dim maxLabelHeight As Integer = 0
        Dim ttfTextWidth As Integer = 0
        Dim ttfTextHeight24 As Integer = 0

        'MAX horizontal width in pixels: AROUND max vertValMAX(FFFFFFFF)
        'MAX vertical height in pixels: AROUND num lines

        'get max labelWidth and labelHeight
        For i = 0 To numHorzElements - 1
            ' Finds the widest and tallest x-axis label, which sets the height of the label bands
            ' above and below the plot.
            TTF_GetTextDimensions(horzElementLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, ttfTextWidth, ttfTextHeight)
            If ttfTextWidth > maxLabelWidth Then maxLabelWidth = ttfTextWidth
            If ttfTextHeight > maxLabelHeight Then maxLabelHeight = ttfTextHeight
        Next

        ' Finds the widest y-axis label, which sets the left margin.
        For i = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, ttfTextWidth, ttfTextHeight)
            If ttfTextWidth > maxGraphValueWidth Then maxGraphValueWidth = ttfTextWidth
            If ttfTextHeight > maxGraphValueHeight Then maxGraphValueHeight = ttfTextHeight
        Next

        'If numVertLines = 0 then use vert MAX AND MIN VALUES TO get max graph value width
        If numVertLines = 0 Then
            ' With no y labels, the axis shows only MIN and MAX, so the margin is sized from those
            ' two numbers written as text.
            TTF_GetTextDimensions(CStr(vertValMIN), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, maxGraphValueWidth, maxGraphValueHeight)
            TTF_GetTextDimensions(CStr(vertValMAX), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, ttfTextWidth, ttfTextHeight)
            If ttfTextWidth > maxGraphValueWidth Then maxGraphValueWidth = ttfTextWidth
            If ttfTextHeight > maxGraphValueHeight Then maxGraphValueHeight = ttfTextHeight
        End If

        ' Without x labels, the label bands take the y-label height instead.
        If maxLabelHeight = 0 Then maxLabelHeight = maxGraphValueHeight

        Dim imgLabelHeight As Integer = maxLabelHeight
        ' The plot leaves a left margin 1.2 times the widest y label. Example: a 400-pixel image
        ' with 50-pixel labels gives a plot 340 pixels wide starting at x 60.
        Dim imgGraphValueWidth As Integer = CInt(imgWidth_Pixels - 0 - 0 - maxGraphValueWidth * 1.2)
        ' One label band is reserved above the plot and one below. Example: height 300 with
        ' 15-pixel labels leaves 270.
        Dim imgGraphHeight As Integer = CInt(imgHeight_Pixels - maxLabelHeight * 2)

        ' The first pixel column inside the left border: margin plus border thickness, for example
        ' 60 + 2 = 62.
        Dim barGraphStartX As Integer = imgWidth_Pixels - imgGraphValueWidth + graphBorderThickness_Pixels
        ' The bottom pixel row inside the frame, the baseline for bar heights. Example: 270 - 2 -
        ' 1 + 15 = 282.
        Dim barGraphStartY As Integer = imgGraphHeight - graphBorderThickness_Pixels - 1 + imgLabelHeight

        ' The inner plot size excludes the border on both sides, for example 336 by 266.
        Dim imgBarGraphW As Integer = imgGraphValueWidth - graphBorderThickness_Pixels * 2
        Dim imgBarGraphH As Integer = imgGraphHeight - graphBorderThickness_Pixels * 2

        ' Each element gets one slot per value plus one empty slot as a gap. Example: 4 elements
        ' with 3 values each split 336 pixels into 16 slots of 21 pixels.
        Dim barWidthGraduation As Double = imgBarGraphW / ((numHorzElements) * (horzNumValsPerElement + 1))
        Dim totalHorzItems As Integer = numHorzElements * horzNumValsPerElement

        ' The layout is returned so callers such as the dot graph can place marks in the same
        ' plot.
        retBarGraphStartX = barGraphStartX
        retBarGraphStartY = barGraphStartY
        retImgBarGraphH = imgBarGraphH
        retBarWidthGraduation = barWidthGraduation

        ' The right edge for the y labels is the outer left edge of the frame.
        Dim renderBarX As Double = barGraphStartX - graphBorderThickness_Pixels
        Dim renderBarY As Double = barGraphStartY

        ' Spacing between grid rows, with the first label at the bottom and the last at the top.
        ' Example: 6 lines over 266 pixels are 53.2 apart.
        Dim lineGraduationY As Double = (imgBarGraphH - 0) / (numVertLines - 1)
        ' Grid lines are half the border thickness and never thinner than one pixel.
        Dim imgGraphLineW As Integer = CInt(graphBorderThickness_Pixels / 2)
        If imgGraphLineW < 1 Then imgGraphLineW = 1

        'draw y axis LINES
        For i = 0 To numVertLines - 1
            'draw lines in a row
            Call TTF_GetTextDimensions(vertLineLabels(i) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, ttfTextWidth, ttfTextHeight24)
            ' The width was measured with a trailing "z", so the label ends about one character
            ' before the frame. Subtracting half the height centres the text on its row.
            Call hDC_DrawText(imgDC, vertLineLabels(i), renderBarX - ttfTextWidth, renderBarY - ttfTextHeight24 / 2, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            ' The first and last rows fall on the frame's bottom and top borders, so only the
            ' inner rows get a grid line.
            If (i <> 0) And Not (i = numVertLines - 1) Then
                Call hDC_DrawLine(imgDC, barGraphStartX - 1, renderBarY, barGraphStartX + imgBarGraphW - 1, renderBarY, imgGraphLineW, graphBorderColor)
            End If
            renderBarY -= lineGraduationY
        Next

        'draw value labels on vertical line
        If numVertLines = 0 Then
            ' With no y labels, MIN is written at the bottom and MAX at the top, one full plot
            ' height apart; renderBarY still holds the bottom row because the loop above did not
            ' run.
            numVertLines = 2
            lineGraduationY = (imgBarGraphH - 0) / (numVertLines - 1)
            Call TTF_GetTextDimensions(CStr(vertValMIN) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, ttfTextWidth, ttfTextHeight24)
            Call hDC_DrawText(imgDC, CStr(vertValMIN), renderBarX - ttfTextWidth, renderBarY - ttfTextHeight24 / 2, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            renderBarY -= lineGraduationY
            Call TTF_GetTextDimensions(CStr(vertValMAX) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, ttfTextWidth, ttfTextHeight24)
            Call hDC_DrawText(imgDC, CStr(vertValMAX), renderBarX - ttfTextWidth, renderBarY - ttfTextHeight24 / 2, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            renderBarY -= lineGraduationY
        End If

        'draw bar vertical pos based on vertValMIn and graph height
        Dim valueBarVertOffset As Double = barGraphStartY + imgBarGraphH * (vertValMIN / (vertValMAX - vertValMIN))

        'draw bar
        renderBarX = barGraphStartX + barWidthGraduation / 2
        ' valueBarVertOffset, computed just above, is the row where value 0 lies. Example: MIN
        ' -50, MAX 50 and height 266 put it at 282 - 133 = 149, so bars grow up or hang down from
        ' there.
        Dim clrIdx As Integer
        Dim clrVal As Integer
        Dim dblVal As Double
        Dim barH As Double

        For i = 0 To totalHorzItems - 1
            ' Colours cycle within each element. With 3 values per element, i = 3 starts the next
            ' element again at colour 0.
            clrIdx = (i Mod horzNumValsPerElement)
            clrVal = valColors(clrIdx)
            dblVal = valValues(i) - vertValMIN
            ' Bar height is measured from MIN. Value 20 on a -50 to 50 scale gives 70/100 * 266 =
            ' 186.2 pixels above the bottom, so its top lies at 95.8.
            barH = dblVal / (vertValMAX - vertValMIN) * imgBarGraphH

            ' Values at or below MIN, and values exactly 0, draw nothing. A value of -20 on that
            ' scale draws from the zero row at 149 down to 202.2.
            If (dblVal > 0) And Not (valValues(i) = 0) Then
                Call hDC_DrawRect(imgDC, renderBarX, valueBarVertOffset, renderBarX + barWidthGraduation - 1, barGraphStartY - barH, clrVal, False)
            End If
            renderBarX += barWidthGraduation
            ' After an element's last value one extra slot is skipped, leaving a gap before the
            ' next group.
            If clrIdx = horzNumValsPerElement - 1 Then renderBarX += barWidthGraduation
        Next

        'draw borders around bar graphs
        Call hDC_DrawRect(imgDC, imgWidth_Pixels - imgGraphValueWidth, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + imgLabelHeight, imgBackColor, False)
        Call hDC_DrawRect(imgDC, imgWidth_Pixels - imgGraphValueWidth, 0 + imgLabelHeight, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + imgLabelHeight, graphBorderColor, False)
        Call hDC_DrawRect(imgDC, imgWidth_Pixels - imgGraphValueWidth, 0 + imgLabelHeight, imgWidth_Pixels - imgGraphValueWidth + graphBorderThickness_Pixels - 1, imgGraphHeight - 1 + imgLabelHeight, graphBorderColor, False)
        Call hDC_DrawRect(imgDC, imgWidth_Pixels - imgGraphValueWidth, imgGraphHeight - graphBorderThickness_Pixels + imgLabelHeight, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)
        Call hDC_DrawRect(imgDC, imgWidth_Pixels - imgGraphValueWidth, imgGraphHeight - graphBorderThickness_Pixels + imgLabelHeight, 0 + imgWidth_Pixels - 1, 0 + imgGraphHeight - 1 + imgLabelHeight, graphBorderColor, False)
        Call hDC_DrawRect(imgDC, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + imgLabelHeight, 0 + imgWidth_Pixels - 1, 0 + imgGraphHeight - 1 + imgLabelHeight, graphBorderColor, False)

        'draw x axis labels
        renderBarX = barGraphStartX + barWidthGraduation / 2
        ' The x labels start at the first bar and step one whole group, values plus gap, at a
        ' time.
        For i = 0 To numHorzElements - 1
            ' The text row is the first one below the frame. Example: 266 + 4 + 15 = 285, one past
            ' the frame's bottom row at 284.
            Call hDC_DrawText(imgDC, horzElementLabels(i), renderBarX, imgBarGraphH + graphBorderThickness_Pixels * 2 + imgLabelHeight, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            renderBarX += barWidthGraduation * (horzNumValsPerElement + 1)
        Next

        ' The caller owns the DC and must destroy it.
        Return imgDC

    End Function


    ''' <summary>
    ''' The bar graph's frame, grid and labels with each value drawn as a dot of its colour at the
    ''' top of where its bar would stand. Returns a 24-bit DC that the caller releases with
    ''' hDC_Destroy.
    ''' </summary>
    Public Function hDC_BuildGraph_DotGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String,
                                                                ByVal vertValMAX As Integer, ByVal vertValMIN As Integer,
                                                                ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double,
                                                                ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer,
                                                                ByRef labelFont As Font, ByVal labelFontColor As Integer,
                                                                ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As IntPtr
        ' The bar graph with every value 0 draws no bars: only its frame, grid and labels.
        Dim totalHorzItems As Integer = numHorzElements * horzNumValsPerElement
        ' The array declares totalHorzItems as its upper bound, which gives one more entry than
        ' needed, all zero, so the bar graph draws no bars.
        Dim noValues(totalHorzItems) As Double
        Dim barGraphStartX As Integer, barGraphStartY As Integer, imgBarGraphH As Integer
        Dim barWidthGraduation As Double
        ' The optional ByRef arguments bring back the plot origin, inner height and slot width, so
        ' the dots share the bar graph's scale.
        Dim imgDC As IntPtr = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, noValues,
                                                      imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor,
                                                      barGraphStartX, barGraphStartY, imgBarGraphH, barWidthGraduation)

        Dim i As Integer
        ' one dot per value, centred in its bar slot, as wide as the slot allows
        Dim dotRadius As Integer = CInt(barWidthGraduation / 2)
        If dotRadius < 1 Then dotRadius = 1
        ' Bars start half a slot in and are one slot wide, so the first bar's centre lies one full
        ' slot from barGraphStartX.
        Dim renderDotX As Double = barGraphStartX + barWidthGraduation
        Dim clrIdx As Integer
        For i = 0 To totalHorzItems - 1
            clrIdx = (i Mod horzNumValsPerElement)
            ' Uses the same mapping as a bar top. Example: MIN 0, MAX 100, height 266 and value 50
            ' give 282 - 133 = 149.
            Dim dotY As Double = barGraphStartY - (valValues(i) - vertValMIN) / (vertValMAX - vertValMIN) * imgBarGraphH
            Call hDC_DrawCircle(imgDC, CInt(renderDotX), CInt(dotY), dotRadius, valColors(clrIdx))
            renderDotX += barWidthGraduation
            ' The extra step after each element's last value skips the gap slot, keeping dots
            ' above their labels.
            If clrIdx = horzNumValsPerElement - 1 Then renderDotX += barWidthGraduation
        Next

        Return imgDC

    End Function

    ''' <summary>
    ''' Builds a bar graph and writes it to imgIOstream in imgFormat. It returns False when the DC
    ''' has no bitmap to save.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String,
                                                                ByVal vertValMAX As Integer, ByVal vertValMIN As Integer,
                                                                ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double,
                                                                ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer,
                                                                ByRef labelFont As Font, ByVal labelFontColor As Integer,
                                                                ByRef imgIOstream As Stream, ByRef imgFormat As ImageFormat,
                                                                ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim imgHDC As IntPtr = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues,
                                                                imgWidth_Pixels, imgHeight_Pixels, imgBackColor,
                                                                labelFont, labelFontColor,
                                                                graphBorderThickness_Pixels, graphBorderColor)
        Dim retval As Boolean
        Try
            ' Zero DPI leaves the resolution alone. The format is used with default encoder
            ' settings, so JPEGs get the default quality and TIFFs keep their colour depth.
            retval = hDC_SaveToStream(imgHDC, imgIOstream, imgFormat, 0, 0)
        Finally
            ' The graph DC is destroyed even when saving throws, so the caller never receives it.
            Call hDC_Destroy(imgHDC)
        End Try

        Return retval

    End Function


End Module
