' Provides GDI and GDI+ helpers that work on device contexts and DIB sections. They read a
' bitmap's header fields, create DIB sections, rotate a DC's contents onto a new DC, draw text,
' and copy, stretch or alpha-blend regions between DCs. They also decode image bytes into Bitmaps
' or JPEG bytes. Several routines get the HBITMAP selected into a DC through hDC_GetHBitMap, wrap
' it in a Bitmap and draw it through a Graphics created from the target DC. Some of these set the
' source bitmap's DPI to the target's DPI while drawing so that pixels map one to one. DCs passed
' in stay with the caller, and DCs created here are returned through ByRef parameters without
' being freed.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.IO

Partial Module modDC

    'Note that DrawText starts at the TOP-LEFT corner of the DC

    Public Function hDIB_GetInfo(ByVal hDIB As IntPtr, Optional ByRef retDIBwidth As Integer = 0, Optional ByRef retDIBheight As Integer = 0, Optional ByRef retDIBstride As Integer = 0, Optional ByRef retDIBplanes As Integer = 0, Optional ByRef retDIBbpp As Integer = 0) As IntPtr
        ' GetObject_NoUDT fills this buffer with the object's raw structure. The offsets read
        ' below follow the BITMAP layout: bmWidth at 4, bmHeight at 8, bmWidthBytes at 12,
        ' bmPlanes at 16, bmBitsPixel at 18, then the bmBits pointer.
        Dim bm() As Byte
        Dim bmBits As IntPtr

        ReDim bm(255)
        GetObject_NoUDT(hDIB, bm.Length, bm)
        'UPGRADE_WARNING: Couldn't resolve default property of object tmpByteArr. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Dim tmpByteArr() As Byte = bm
        ' lPtr stays 0 when the pointer size is neither 4 nor 8, so the function then returns
        ' IntPtr.Zero as the bits pointer.
        Dim lPtr As Long
        Dim iPtrSize As Integer = IntPtr.Size
        If iPtrSize = 4 Then
            ' On 32-bit processes bmBits directly follows the two 16-bit fields, at offset 20.
            lPtr = BitConverter.ToInt32(tmpByteArr, 20)
        ElseIf iPtrSize = 8 Then
            ' On 64-bit processes the pointer is aligned to 8 bytes, which moves bmBits from 20 to
            ' 24.
            lPtr = BitConverter.ToInt64(tmpByteArr, 24)
        End If
        bmBits = New IntPtr(lPtr)
        ' The stride read here is bmWidthBytes, the byte length of one scan line as reported by
        ' GDI.
        retDIBwidth = BitConverter.ToInt32(bm, 4)
        retDIBheight = BitConverter.ToInt32(bm, 8)
        retDIBstride = BitConverter.ToInt32(bm, 12)
        retDIBplanes = BitConverter.ToInt16(bm, 16)
        retDIBbpp = BitConverter.ToInt16(bm, 18)
        ' BITMAP occupies 24 bytes on 32-bit and 32 bytes on 64-bit, so 24 + 2 × pointer size
        ' lands 8 bytes into the header that follows it for either pointer size.
        Dim tImageSize As Integer = BitConverter.ToInt32(bm, 24 + iPtrSize + iPtrSize) 'I'm not sure why, but bmType is actually length, bmWidth, height



        If tImageSize < 1 Then tImageSize = tImageSize

        ' Returns the pixel-data pointer, while the dimensions, stride, planes and bit depth come
        ' back through the ByRef parameters.
        Return bmBits
    End Function

    ''' <summary>
    ''' Builds a DIB section against the caller's DC. dibPointer receives the pixel memory that
    ''' belongs to the returned handle, and that memory becomes invalid once the handle is deleted
    ''' through hDIB_Destroy.
    ''' </summary>
    Private Function hDIB_CreateForDC(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitsPerPixel As Integer, ByRef dibPointer As IntPtr, ByVal hDC As IntPtr) As IntPtr
        'Purpose : Creates a DIB section of the specified dimensions
        'Inputs  : imgWidth, imgHeight: Dimensions of bitmap
        '          imgBitsPerPixel:     16,24, or 32
        'Outputs : Handle to device-dependent bitmap (DIB)
        Dim hDIB As IntPtr
        Dim bmiDIB() As Byte
        Dim colorTable As Integer
        Dim lngBitsPerPixel As Integer
        Dim bufferLen As Integer
        Dim imgBytes As Integer
        Dim dibBits As IntPtr

        ' Any depth other than 16, 24 or 32 is replaced by 16, so a request for 8 bpp yields a 16
        ' bpp section.
        If imgBitsPerPixel <> 16 And imgBitsPerPixel <> 24 And imgBitsPerPixel <> 32 Then
            lngBitsPerPixel = 16
        Else
            lngBitsPerPixel = imgBitsPerPixel
        End If

        imgBytes = DIB_GetBytesPerScanLine(imgWidth, lngBitsPerPixel)

        'Populate BITMAPINFO structure
        ReDim bmiDIB(0)
        ' Passed to CreateDIBSection as the usage flag, where 0 means DIB_RGB_COLORS.
        colorTable = 0
        DIB_CreateBITMAPINFO(imgWidth, imgHeight, lngBitsPerPixel, bmiDIB, 0, 0)

        'Use BITMAPINFO to create the DIBSection
        hDIB = CreateDIBSection_NoUDT(hDC, bmiDIB, colorTable, dibBits, IntPtr.Zero, 0)
        dibPointer = dibBits

        Return hDIB
    End Function

    ''' <summary>
    ''' Works like hDIB_CreateForDC, but uses a temporary memory DC compatible with the screen
    ''' instead of a caller-supplied DC.
    ''' </summary>
    Private Function hDIB_Create(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitsPerPixel As Integer, ByRef dibPointer As IntPtr) As IntPtr
        'Purpose : Creates a DIB section of the specified dimensions
        'Inputs  : imgWidth, imgHeight: Dimensions of bitmap
        '          imgBitsPerPixel:     16,24, or 32
        'Outputs : Handle to device-dependent bitmap (DIB)
        Dim hDIB As IntPtr
        Dim bmiDIB() As Byte
        Dim colorTable As Integer
        Dim lngBitsPerPixel As Integer
        Dim bufferLen As Integer
        Dim imgBytes As Integer
        Dim dibBits As IntPtr

        If imgBitsPerPixel <> 16 And imgBitsPerPixel <> 24 And imgBitsPerPixel <> 32 Then
            lngBitsPerPixel = 16
        Else
            lngBitsPerPixel = imgBitsPerPixel
        End If

        imgBytes = DIB_GetBytesPerScanLine(imgWidth, lngBitsPerPixel)

        'Populate BITMAPINFO structure
        ReDim bmiDIB(0)
        colorTable = 0
        DIB_CreateBITMAPINFO(imgWidth, imgHeight, lngBitsPerPixel, bmiDIB, 0, 0)

        'Use BITMAPINFO to create the DIBSection
        Dim tmpDC As IntPtr = CreateCompatibleDC(IntPtr.Zero)
        ' The new section is not selected into tmpDC, so deleting the temporary DC right
        ' afterwards leaves the section valid.
        hDIB = CreateDIBSection_NoUDT(tmpDC, bmiDIB, colorTable, dibBits, IntPtr.Zero, 0)
        DeleteDC(tmpDC)
        dibPointer = dibBits

        Return hDIB
    End Function

    ''' <summary>
    ''' Creates a new DC sized for the rotated image and draws the source into it. Only multiples of
    ''' 90 degrees (positive or negative) are handled. The translation moves the image so that,
    ''' after rotating about the origin, it lands back inside the positive quadrant of the new DC.
    ''' </summary>
    Public Sub hDC_RotateOntoNewDC_MOD90(ByVal srcDC As IntPtr, ByVal srcDCwidth As Integer, ByVal srcDCheight As Integer, ByVal rotateValue As Integer, ByRef retDstDC As IntPtr, ByRef retDstDCwidth As Integer, ByRef retDstDCheight As Integer, ByVal newDCbpp As Integer)
        Dim iTransX As Integer
        Dim iTransY As Integer
        Dim gFrom As Graphics
        Dim hBmp As IntPtr
        Dim bmImage As Bitmap

        ' Any rotateValue not listed below, such as 45, leaves both sizes at 0 and the translation
        ' at 0, so the new DC has zero size.
        retDstDCwidth = 0 : retDstDCheight = 0

        Select Case rotateValue
            ' Take a 200x100 source rotated 90. The translation gives (x, y-100), and the rotation
            ' then maps that to (100-y, x). Corner (0,0) goes to (100,0) and corner (200,100) goes
            ' to (0,200), which fills a 100x200 target.
            Case 90, -270
                iTransX = 0
                iTransY = -srcDCheight
                retDstDCwidth = srcDCheight : retDstDCheight = srcDCwidth
            Case 180, -180
                ' Take a 200x100 source rotated 180. The translation gives (x-200, y-100), and the
                ' rotation flips that to (200-x, 100-y), which stays within the same 200x100 size.
                iTransX = -srcDCwidth
                iTransY = -srcDCheight
                retDstDCwidth = srcDCwidth : retDstDCheight = srcDCheight
            Case 270, -90
                ' Take a 200x100 source rotated 270. The translation gives (x-200, y), and the
                ' rotation maps that to (y, 200-x), which fits a 100x200 target.
                iTransX = -srcDCwidth
                iTransY = 0
                retDstDCwidth = srcDCheight : retDstDCheight = srcDCwidth
            Case 360, 0
                retDstDCwidth = srcDCwidth : retDstDCheight = srcDCheight
        End Select

        ' The new DC starts white, so any area the rotated image does not cover stays white.
        retDstDC = hDC_Create(retDstDCwidth, retDstDCheight, newDCbpp, RGB(255, 255, 255), True)

        gFrom = Graphics.FromHdc(retDstDC)
        hBmp = hDC_GetHBitMap(srcDC)
        bmImage = Bitmap.FromHbitmap(hBmp)
        gFrom.TranslateTransform(iTransX, iTransY)
        ' Append makes the rotation apply after the translation set on the line above. Reversing
        ' the order would leave the image off-canvas.
        gFrom.RotateTransform(rotateValue, Drawing2D.MatrixOrder.Append)
        gFrom.DrawImageUnscaled(bmImage, 0, 0)
        bmImage.Dispose() : gFrom.Dispose()
    End Sub

    ''' <summary>
    ''' Resets the handle to zero after deleting it, so a second call with the same variable does
    ''' nothing.
    ''' </summary>
    Private Sub hDIB_Destroy(ByRef imgDIB As IntPtr)
        'Purpose : Destroys DIB created by hDIB_Create()
        'Inputs  : imgDIB: Handle to DIB
        If Not imgDIB = IntPtr.Zero Then
            Dim iDeleteObject As Integer = DeleteObject(imgDIB)
            imgDIB = IntPtr.Zero
        End If
    End Sub

    Private Function DIB_GetBytesPerScanLine(ByVal imgWidth As Integer, ByVal imgBitsPerPixel As Integer) As Integer
        'Purpose : Calculates the number of bytes in a DIB scan line
        '          Rounds up number of bytes to next 4 byte boundary
        Dim dblBytesPerLine As Double
        Dim intBytesPerLine As Integer
        Dim padding As Integer

        ' Computes the exact bit width in bytes, then rounds it up to a whole byte. For example, 5
        ' pixels at 1 bpp is 0.625 bytes, which rounds up to 1.
        dblBytesPerLine = (imgWidth * imgBitsPerPixel) / 8
        intBytesPerLine = CInt(Fix(dblBytesPerLine))
        If dblBytesPerLine > intBytesPerLine Then
            intBytesPerLine = intBytesPerLine + 1
        End If

        ' Pads up to the next multiple of 4. For example, 3 pixels at 24 bpp is 9 bytes, which
        ' gets 3 bytes of padding for a total of 12. A width already divisible by 4 gets no
        ' padding.
        If intBytesPerLine Mod 4 <> 0 Then
            padding = 4 - (intBytesPerLine Mod 4)
        Else
            padding = 0
        End If

        DIB_GetBytesPerScanLine = padding + intBytesPerLine
    End Function

    ''' <summary>
    ''' Creates a GDI font from the name and style flags, draws with it and destroys it again.
    ''' txtForeColor is a COLORREF value, and the text is drawn with a transparent background so the
    ''' existing pixels show between glyphs.
    ''' </summary>
    Public Sub hDC_DrawText(ByVal imageDC As IntPtr, ByVal txtText As String, ByVal txtX As Integer, ByVal txtY As Integer, ByVal txtFontName As String, ByVal fontPointSize As Integer, Optional ByVal fontBold As Boolean = False, Optional ByVal fontItalic As Boolean = False, Optional ByVal fontUnderlined As Boolean = False, Optional ByVal fontStrike As Boolean = False, Optional ByVal txtOrientation As Integer = 0, Optional ByVal txtForeColor As Integer = 0)
        'Font weight is typically 400 normal, 700 for bold
        Dim FontWeight As Integer

        If fontBold = True Then
            FontWeight = FW_BOLD
        Else
            FontWeight = FW_NORMAL
        End If

        ' A LOGFONT face name holds 32 characters including the terminator, so longer names are
        ' cut to 31.
        If Len(txtFontName) > 31 Then
            txtFontName = Left(txtFontName, 31)
        End If

        'Set the font.
        Dim fontHandle As IntPtr = CreateFont(fontPointSize, 0, txtOrientation * 10, txtOrientation * 10, FontWeight, fontItalic, fontUnderlined, fontStrike, modWinAPI.CharSet.DEFAULT_CHARSET, OutPrecision.OUT_DEFAULT_PRECIS, CLIP_DEFAULT_PRECIS, Quality.DEFAULT_QUALITY, VariantPitch.DEFAULT_PITCH Or FamilyFont.FF_DONTCARE, txtFontName + vbNullChar)
        Dim previousFontHandle As IntPtr = SelectObject(imageDC, fontHandle)

        'Set the hDC to draw on.
        SetTextColor(imageDC, txtForeColor)
        SetBkMode(imageDC, BackgroundMode.TRANSPARENT)
        TextOut(imageDC, txtX, txtY, txtText, Len(txtText))

        'clean up the font object
        SelectObject(imageDC, previousFontHandle)
        DeleteObject(fontHandle)
    End Sub

    ''' <summary>
    ''' Converts a .NET Font into a new GDI font handle with ToHfont. That handle is deleted at the
    ''' end, so each call creates and frees its own handle.
    ''' </summary>
    Public Sub hDC_DrawText(ByVal imageDC As IntPtr, ByVal txtText As String, ByVal txtX As Integer, ByVal txtY As Integer, ByVal txtFont As Font, Optional ByVal txtOrientation As Integer = 0, Optional ByVal txtForeColor As Integer = 0)
        Dim txtFontName As String

        txtFontName = txtFont.Name

        If Len(txtFontName) > 31 Then
            txtFontName = Left(txtFontName, 31)
        End If

        'Set the font.
        Dim fontHandle As IntPtr = txtFont.ToHfont
        Dim previousFontHandle As IntPtr = SelectObject(imageDC, fontHandle)

        'Set the hDC to draw on.
        SetTextColor(imageDC, txtForeColor)
        SetBkMode(imageDC, BackgroundMode.TRANSPARENT)
        TextOut(imageDC, txtX, txtY, txtText, Len(txtText))

        'clean up the font object
        SelectObject(imageDC, previousFontHandle)
        DeleteObject(fontHandle)
    End Sub

    ''' <summary>
    ''' Uses a font handle that the caller owns. The handle is only selected for the draw and then
    ''' deselected, never deleted, so the caller must free it.
    ''' </summary>
    Public Sub hDC_DrawText(ByVal imageDC As IntPtr, ByVal txtText As String, ByVal txtX As Integer, ByVal txtY As Integer, ByVal txtFont As IntPtr, Optional ByVal txtOrientation As Integer = 0, Optional ByVal txtForeColor As Integer = 0)
        Dim fontHandle As IntPtr = txtFont
        Dim previousFontHandle As IntPtr = SelectObject(imageDC, fontHandle)

        'Set the hDC to draw on.
        SetTextColor(imageDC, txtForeColor)
        SetBkMode(imageDC, BackgroundMode.TRANSPARENT)
        TextOut(imageDC, txtX, txtY, txtText, Len(txtText))

        'clean up the font object
        SelectObject(imageDC, previousFontHandle)
    End Sub

    ''' <summary>
    ''' Copies, and optionally scales, an inclusive rectangle of the source DC to the destination DC
    ''' with StretchBlt. The return value is True when StretchBlt reports success.
    ''' </summary>
    Public Function hDC_CopySection(ByVal srcDC As IntPtr, ByVal destDC As IntPtr, Optional ByVal srcX1 As Integer = 0, Optional ByVal srcY1 As Integer = 0, Optional ByVal srcX2 As Integer = -1, Optional ByVal srcY2 As Integer = -1, Optional ByVal destX As Integer = 0, Optional ByVal destY As Integer = 0, Optional ByVal HscalePct As Double = 100.0#, Optional ByVal VscalePct As Double = 100.0#, Optional ByVal pasteTransparent As Boolean = False) As Boolean
        Dim Result As Integer
        Dim rasterOp As Integer

        If pasteTransparent = True Then
            Call hDC_SetStretchToGray(destDC, True)
            ' SRCAND combines the source and destination bitwise, so white source pixels (all bits
            ' set) leave the destination unchanged. That is what makes a white background act as
            ' transparent.
            rasterOp = SRCAND
        Else
            Call hDC_SetStretchToGray(destDC, False)
            rasterOp = SRCCOPY
        End If

        Dim width As Integer
        Dim height As Integer
        Dim destWidth As Integer
        Dim destHeight As Integer
        ' A value of -1 for either corner selects the whole source DC.
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, width, height)
            srcX2 = width - 1 : srcY2 = height - 1
        End If
        ' Both coordinate pairs are passed to hDC_SetLowHigh_Long before the sizes are computed.
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)
        ' Coordinates are inclusive, so x from 0 to 99 gives a width of 100.
        width = srcX2 - srcX1 + 1
        height = srcY2 - srcY1 + 1
        ' Scaling truncates. A width of 3 at 150% gives 4.5, which becomes 4, and a width of 100
        ' at 50% gives 50.
        destWidth = CInt(Fix(width * HscalePct / 100.0#))
        destHeight = CInt(Fix(height * VscalePct / 100.0#))

        '. . . and copy the image
        Result = StretchBlt(destDC, destX, destY, destWidth, destHeight, srcDC, srcX1, srcY1, width, height, rasterOp)
        Return Not (Result = 0)

    End Function

    ''' <summary>
    ''' Blends a source rectangle onto the destination using the source's own per-pixel alpha,
    ''' stretching it to newWidth by newHeight.
    ''' </summary>
    Public Function hDC_AlphaBlend(ByVal destDC As IntPtr, ByVal destX As Integer, ByVal destY As Integer, ByVal newWidth As Integer, ByVal newHeight As Integer, ByVal srcDC As IntPtr, ByVal srcX1 As Integer, ByVal srcY1 As Integer, ByVal srcWidth As Integer, ByVal srcHeight As Integer) As Boolean
        Dim bfFunction(3) As Byte
        bfFunction(0) = 0 'https://docs.microsoft.com/en-us/previous-versions/windows/desktop/osp/alphablend
        bfFunction(1) = 0
        bfFunction(2) = 255
        ' The four bytes form a BLENDFUNCTION: AC_SRC_OVER, no flags, a constant alpha of 255 so
        ' only per-pixel alpha applies, and AC_SRC_ALPHA. AC_SRC_ALPHA expects the source pixels
        ' to be premultiplied.
        bfFunction(3) = 1

        Dim aBlendFunc As Integer
        ' Packs the four bytes little-endian into one Int32 so that the structure can be passed by
        ' value.
        aBlendFunc = BitConverter.ToInt32(bfFunction, 0)
        Dim Result As Integer
        Result = AlphaBlend_INTfunc(destDC, destX, destY, newWidth, newHeight, srcDC, srcX1, srcY1, srcWidth, srcHeight, aBlendFunc)

        Return Not (Result = 0)
    End Function

    Public Function hDC_CopySection_InTiles_SUBT(ByVal srcDC As IntPtr, ByVal destDC As IntPtr, Optional ByVal srcX1 As Integer = 0, Optional ByVal srcY1 As Integer = 0, Optional ByVal srcX2 As Integer = -1, Optional ByVal srcY2 As Integer = -1, Optional ByVal destX As Integer = 0, Optional ByVal destY As Integer = 0, Optional ByVal destWidth As Integer = -1, Optional ByVal destHeight As Integer = -1) As Boolean

        Dim width As Integer
        Dim height As Integer
        Dim destX2 As Integer
        Dim destY2 As Integer

        ' Applies the same -1 default as hDC_CopySection, but here the inclusive width and height
        ' are computed before the coordinate pairs go through hDC_SetLowHigh_Long.
        If srcX2 = -1 Or srcY2 = -1 Then
            Call hDC_GetDimensions(srcDC, width, height)
            srcX2 = width - 1 : srcY2 = height - 1
        Else
            width = srcX2 - srcX1 + 1
            height = srcY2 - srcY1 + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)
        ' When either destination size is -1, the destination size defaults to the source size and
        ' the far corner is measured from 0.
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = width : destHeight = height
            destX2 = destWidth - 1 : destY2 = destHeight - 1
        Else
            destX2 = destX + destWidth - 1 : destY2 = destY + destHeight - 1
        End If


    End Function

    ''' <summary>
    ''' Decodes encoded image bytes through GDI+. An array with fewer than 2 bytes, or any exception
    ''' including a Nothing array, yields Nothing.
    ''' </summary>
    Public Sub ArrayB_to_Image(ByRef ByteArr() As Byte, ByRef NewImage As System.Drawing.Image)
        Try
            If ByteArr.GetUpperBound(0) > 0 Then
                Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(ByteArr)
                Dim tmpImg As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                ' GDI+ needs the stream to stay open for as long as an Image loaded from it
                ' exists. Copying into a new Bitmap lets the stream and the temporary image be
                ' released right away.
                NewImage = New Bitmap(tmpImg)

                tmpImg.Dispose() : ms.Close() : ms.Dispose()
            Else
                NewImage = Nothing
            End If
        Catch ex As Exception
            NewImage = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Encodes a Bitmap to JPEG bytes through WPF. QualityLevel accepts 1 to 100. Any failure
    ''' surfaces as an exception; otherwise the function returns True.
    ''' </summary>
    Public Function Image_SaveAsJPG_BitmapImage(ByVal inpBitmap As System.Drawing.Bitmap, ByVal jpgQualityPct As Integer, ByRef outJPGbytes() As Byte) As Boolean
        ' GetHbitmap creates a separate GDI bitmap, which must be released with the DeleteObject
        ' call at the end.
        Dim tmphBmp As IntPtr = inpBitmap.GetHbitmap
        Dim tmpBitmapImage As System.Windows.Media.Imaging.BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(tmphBmp, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions)
        Dim enc As New System.Windows.Media.Imaging.JpegBitmapEncoder
        enc.QualityLevel = jpgQualityPct
        Dim ms As New System.IO.MemoryStream
        enc.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(tmpBitmapImage))
        enc.Save(ms)

        ' The stream is rewound before reading, because after Save its position sits at the end.
        ReDim outJPGbytes(ms.Length - 1)
        ms.Position = 0
        ms.Read(outJPGbytes, 0, outJPGbytes.Length)

        ms.Close() : ms.Dispose()
        DeleteObject(tmphBmp)
        Return True
    End Function

    ''' <summary>
    ''' Decodes one page of image bytes, trying the WPF decoder first and falling back to GDI+ at
    ''' DoBackup after any exception. An empty array returns Nothing without trying the fallback. If
    ''' both paths fail, NewImage stays Nothing.
    ''' </summary>
    Public Sub ArrayB_to_Image(ByRef ByteArr() As Byte, ByRef NewImage As System.Drawing.Bitmap, Optional ByVal multipageIndex As Integer = 0)
        Dim ms As System.IO.MemoryStream = Nothing
        Dim tmpImg As System.Drawing.Bitmap = Nothing
        Try
            If ByteArr.Length > 0 Then
                ' The stream wraps the same array without growing, so writing the array back into
                ' it leaves the contents as they were. The stream is then rewound for reading.
                ms = New System.IO.MemoryStream(ByteArr)
                ms.Position = 0
                ms.Write(ByteArr, 0, ByteArr.Length)
                ms.Position = 0
                Dim inpWPFimage As System.Windows.Media.Imaging.BitmapSource = modWPFimaging.BitmapImage_FromStream(ms, multipageIndex, False)
                NewImage = modWPFimaging.BitmapImage2Bitmap(inpWPFimage)
                ' Copies the DPI reported by the WPF decoder onto the resulting Bitmap.
                NewImage.SetResolution(inpWPFimage.DpiX, inpWPFimage.DpiY)

                ms.Close() : ms.Dispose()
            Else
                NewImage = Nothing
            End If
        Catch ex As Exception
            If Not IsNothing(ms) Then ms.Close() : ms.Dispose()
            If Not IsNothing(tmpImg) Then tmpImg.Dispose()
            NewImage = Nothing
            GoTo DoBackup
        End Try
        Exit Sub
DoBackup:
        Try
            ms = New System.IO.MemoryStream(ByteArr)
            Dim tmpGDIplusImg As System.Drawing.Image = System.Drawing.Image.FromStream(ms)

            ' Page 0 is the default active frame, so a frame is selected only for later pages of a
            ' multipage image such as a TIFF.
            If multipageIndex > 0 Then tmpGDIplusImg.SelectActiveFrame(Imaging.FrameDimension.Page, multipageIndex)

            NewImage = New Bitmap(tmpGDIplusImg)

            tmpGDIplusImg.Dispose() : ms.Close() : ms.Dispose()

        Catch ex As Exception
            If Not IsNothing(ms) Then ms.Dispose()
            If Not IsNothing(tmpImg) Then tmpImg.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Re-encodes image bytes as JPEG. retJPGbytes stays a 1-byte array when the input is empty or
    ''' anything fails, so callers can recognise failure by its length.
    ''' </summary>
    Public Sub ArrayB_to_JpegBytes(ByRef ByteArr() As Byte, ByRef retJPGbytes() As Byte, Optional ByVal multipageIndex As Integer = 0, Optional jpgQualityPct As Integer = 100, Optional ByVal targetMaxOutputSize As Integer = 0)

        ReDim retJPGbytes(0)

        Dim ms As System.IO.MemoryStream = Nothing

        Try
            If ByteArr.Length > 0 Then
                ms = New System.IO.MemoryStream(ByteArr)
                ms.Position = 0
                ms.Write(ByteArr, 0, ByteArr.Length)
                ms.Position = 0


                Dim bmpSource As New System.Windows.Media.Imaging.BitmapImage()
                bmpSource.BeginInit()
                ' OnLoad decodes all pixels during EndInit, so the source stream can be closed
                ' later without affecting bmpSource.
                bmpSource.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bmpSource.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat Or System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile
                bmpSource.StreamSource = ms
                bmpSource.EndInit()
                Dim inputDpiX As Single = bmpSource.DpiX
                Dim inputDpiY As Single = bmpSource.DpiY

                Dim ResizedJpegMS As System.IO.MemoryStream
                Do 'Convert to Jpeg

                    ResizedJpegMS = modWPFimaging.BitmapImage2JPEGbytes(bmpSource, jpgQualityPct, 0)
                    ' Quality drops by 7 while the output is at least targetMaxOutputSize and the
                    ' quality is still 50 or more. Starting at 100, the encoder tries 100, 93, 86,
                    ' 79, 72, 65, 58, 51 and finally 44, and it keeps the result at 44 even if
                    ' that is still too large. A target below 1 encodes once.
                    If ResizedJpegMS.Length >= targetMaxOutputSize And targetMaxOutputSize >= 1 And jpgQualityPct >= 50 Then
                        ResizedJpegMS.Dispose()
                        jpgQualityPct -= 7
                    Else
                        Exit Do
                    End If
                Loop

                ResizedJpegMS.Position = 0

                ReDim retJPGbytes(ResizedJpegMS.Length - 1)
                ResizedJpegMS.Read(retJPGbytes, 0, retJPGbytes.Length)

                ResizedJpegMS.Close()
                ResizedJpegMS.Dispose()

                bmpSource.StreamSource = Nothing 'important to get rid of the lock on the actual stream
                ms.Close()
                ms.Dispose()

                ' Freezing makes the BitmapSource immutable once its stream has been detached.
                bmpSource.Freeze()
                bmpSource = Nothing
            Else
            End If
        Catch ex As Exception
            If Not IsNothing(ms) Then ms.Close() : ms.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Draws a file's image at the DC's top-left corner at its native pixel size. The Bitmap is
    ''' disposed right after drawing, which releases the file.
    ''' </summary>
    Public Sub hDC_DrawImageFile(ByVal hDC As IntPtr, ByRef imageFile As String)
        Dim inpImg As New Bitmap(imageFile)
        hDC_DrawImageObjectUnscaled(hDC, inpImg, 0, 0)
        inpImg.Dispose()
    End Sub

    Public Sub hDC_DrawImageBytes_JPG(ByVal hDC As IntPtr, ByRef imageFileBytes() As Byte, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBPP As Integer, ByVal outXpos As Integer, ByVal outYpos As Integer, ByVal outWidth As Integer, ByVal outHeight As Integer)
        'OBSOLETE FUNCTION - USE GDI+ instead

        'This supports:
        'JPG 24bpp, 4 bytes per scanline, and no Huffman tables
        'JPG destWidth, destHeight must not be 0

        Dim lngDestWidth As Integer = Image_GetBytesPerScanLine(jpgWidth, jpgBPP, 4)
        Dim lngJPGbytesLen As Integer = imageFileBytes.Length
        Dim biDIB() As Byte
        ReDim biDIB(0)
        ' The BITMAPINFO width used here is the value from Image_GetBytesPerScanLine, not
        ' jpgWidth.
        DIB_CreateBITMAPINFO(lngDestWidth, jpgHeight, jpgBPP, biDIB, 0, 0)

        Dim hImageBits As IntPtr
        ' The bytes are copied into unmanaged memory and passed to StretchDIBits as raw pixel
        ' bits, using DIB_RGB_COLORS and SRCCOPY. The memory is freed after the call.
        hImageBits = Marshal.AllocHGlobal(imageFileBytes.Length)
        System.Runtime.InteropServices.Marshal.Copy(imageFileBytes, 0, hImageBits, imageFileBytes.Length)
        'Copy image bits to hImageBits . . .

        Dim intResult As Integer
        intResult = StretchDIBits_NoUDT_ByVal(hDC, outXpos, outYpos, outWidth, outHeight, 0, 0, jpgWidth, jpgHeight, hImageBits, biDIB, 0, SRCCOPY)

        If intResult <> 0 Then
            intResult = intResult
        Else
            intResult = intResult
        End If
        intResult = intResult

        Marshal.FreeHGlobal(hImageBits)
    End Sub

    ''' <summary>
    ''' Decodes with the multipage overload at page 0. A Nothing result is harmless, because
    ''' hDC_DrawImageObjectUnscaled returns early on Nothing.
    ''' </summary>
    Public Sub hDC_DrawImageBytes(ByVal hDC As IntPtr, ByRef imageFileBytes() As Byte)
        Dim bmp As Bitmap = Nothing
        ArrayB_to_Image(imageFileBytes, bmp, 0)

        Call hDC_DrawImageObjectUnscaled(hDC, bmp, 0, 0)

        If Not IsNothing(bmp) Then bmp.Dispose()
    End Sub

    Public Sub hDC_DrawImageObjectScaled(ByVal hDC As IntPtr, ByVal imgObj As Bitmap, Optional ByVal posX As Integer = 0, Optional ByVal posY As Integer = 0, Optional ByVal outWidth As Integer = 0, Optional ByVal outHeight As Integer = 0, Optional ByVal convertRGBtoCMYK As Boolean = False)
        Dim srcWidth As Integer = imgObj.Width
        Dim srcHeight As Integer = imgObj.Height

        ' Natural size is used only when both sizes are 0. If just one is 0, that dimension stays
        ' 0.
        If outWidth = 0 And outHeight = 0 Then outWidth = srcWidth : outHeight = srcHeight

        Dim gFrom As Graphics = Graphics.FromHdc(hDC)

        If convertRGBtoCMYK = True Then
            ' The colour matrix is applied through ImageAttributes. This path leaves the bitmap's
            ' resolution untouched.
            Dim CM As ColorMatrix = Color_GetMatrix_RGBtoCMYK()

            Dim IA As New ImageAttributes
            IA.SetColorMatrix(CM)
            gFrom.DrawImage(imgObj, New Rectangle(posX, posY, outWidth, outHeight), 0, 0, imgObj.Width, imgObj.Height, GraphicsUnit.Pixel, IA)
            IA.Dispose()
        Else
            ' This path sets the caller's bitmap to the DC's DPI and does not restore the old
            ' value.
            imgObj.SetResolution(gFrom.DpiX, gFrom.DpiY)
            gFrom.DrawImage(imgObj, New Rectangle(posX, posY, outWidth, outHeight))
        End If
        gFrom.Dispose()

    End Sub

    Private Function Color_GetMatrix_InvertColors() As ColorMatrix
        ' GDI+ multiplies the colour as a row vector by this matrix, with the fifth row adding a
        ' constant. Each channel therefore becomes 1 minus itself, so red 0.25 becomes 0.75, while
        ' alpha is kept.
        Dim CM As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                        {New Single() _
                         {-1, 0, 0, 0, 0},
                         New Single() _
                         {0, -1, 0, 0, 0},
                         New Single() _
                         {0, 0, -1, 0, 0},
                         New Single() _
                         {0, 0, 0, 1, 0},
                         New Single() _
                         {1, 1, 1, 0, 1}})
        Return CM
    End Function

    Private Function Color_GetMatrix_RGBtoCMYK() As ColorMatrix
        ' Each output channel is a weighted mix of the input channels taken down its column. For
        ' example, pure red (1,0,0) becomes (0.92, 0.2, 0.08), while alpha is unchanged.
        Dim CM As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                        {New Single() _
                         {0.92, 0.2, 0.08, 0, 1},
                         New Single() _
                         {0.04, 0.75, 0.07, 0, 0},
                         New Single() _
                         {0.04, 0.05, 0.85, 0, 0},
                         New Single() _
                         {0, 0, 0, 1, 0},
                         New Single() _
                         {0, 0, 0, 0, 1}})
        Return CM
    End Function

    Public Sub Image_SetPalette_1bit(ByVal imgObj As System.Drawing.Image, ByVal color0 As System.Drawing.Color, ByVal color1 As System.Drawing.Color)
        'OBSOLETE FUNCTION - DOESN'T WORK - USE GDI+ instead
        Dim p = imgObj.Palette
        p.Entries.SetValue(color0, 0)
        p.Entries.SetValue(color1, 1)
        imgObj.Palette = p
    End Sub

    ''' <summary>
    ''' Draws at the image's own pixel size, since both output sizes start at 0 and are replaced by
    ''' the source size. Nothing is ignored.
    ''' </summary>
    Public Sub hDC_DrawImageObjectUnscaled(ByVal hDC As IntPtr, ByVal srcImg As Bitmap, Optional ByVal posX As Integer = 0, Optional ByVal posY As Integer = 0)
        If IsNothing(srcImg) Then Exit Sub
        Dim srcWidth As Integer = srcImg.Width
        Dim srcHeight As Integer = srcImg.Height
        Dim outWidth As Integer = 0
        Dim outHeight As Integer = 0

        If outWidth = 0 And outHeight = 0 Then outWidth = srcWidth : outHeight = srcHeight

        Dim gFrom As Graphics = Graphics.FromHdc(hDC)

        ' The image's DPI is set to the DC's DPI so DrawImageUnscaled maps one image pixel to one
        ' device pixel. The original DPI is restored afterwards.
        Dim prevDPI As PointF = modDC.ImageDPI_Get(srcImg)
        modDC.ImageDPI_Set(srcImg, gFrom.DpiX, gFrom.DpiY)

        gFrom.DrawImageUnscaled(srcImg, posX, posY, outWidth, outHeight)

        modDC.ImageDPI_Set(srcImg, prevDPI.X, prevDPI.Y) : gFrom.Dispose()

    End Sub

    Public Function hDC_CreateFromImageFile(ByVal imgFileName As String, ByRef retDC As IntPtr, ByRef retDCwidth As Integer, ByRef retDCheight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer) As Boolean
        ' An empty name clears every output and returns False without touching the file system.
        If imgFileName = "" Then retDC = IntPtr.Zero : retDCwidth = 0 : retDCheight = 0 : retDPIx = 0 : retDPIy = 0 : Return False

        ' The file is copied into memory in 32000-byte chunks so the file handle can be closed
        ' right away. A missing file raises an exception here.
        Dim MS As New System.IO.FileStream(imgFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim ms2 As New System.IO.MemoryStream(MS.Length)
        Dim intBufferSize As Integer = 32000
        Dim bytBuffer(0 To intBufferSize - 1) As Byte

        Do
            ' Read returns the number of bytes it actually filled, and 0 at end of file, which
            ' ends the loop.
            intBufferSize = MS.Read(bytBuffer, 0, intBufferSize)
            If intBufferSize = 0 Then Exit Do
            ms2.Write(bytBuffer, 0, intBufferSize)
        Loop
        ms2.Position = 0

        MS.Close()

        Dim gdiImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms2)

        ' Copies the decoded image into its own Bitmap before drawing it into the new 32 bpp white
        ' DC.
        Dim tmpBmp1 As New Bitmap(gdiImage, gdiImage.Width, gdiImage.Height)
        Dim tmpGraphics1 As Graphics = Graphics.FromImage(tmpBmp1)

        retDC = hDC_Create(gdiImage.Width, gdiImage.Height, 32, RGB(255, 255, 255), True)
        retDCwidth = gdiImage.Width
        retDCheight = gdiImage.Height
        ' CInt rounds half to even, so 96.0 becomes 96 and 72.5 becomes 72.
        retDPIx = CInt(gdiImage.HorizontalResolution)
        retDPIy = CInt(gdiImage.VerticalResolution)

        tmpGraphics1.Dispose()
        tmpGraphics1 = Graphics.FromHdc(retDC)
        tmpGraphics1.DrawImageUnscaled(tmpBmp1, 0, 0)

        tmpBmp1.Dispose()
        gdiImage.Dispose() 'do this or TIFF file will be locked until app closes
        ms2.Close()

        tmpGraphics1.Dispose()
        ms2.Dispose()
        MS.Dispose()

        ' Reports success only when hDC_Create returned a nonzero handle.
        Return (Not (retDC = IntPtr.Zero))

    End Function

    ''' <summary>
    ''' Copies a floating-point source rectangle between DCs through GDI+ with high-quality bicubic
    ''' resampling. It returns True whenever no exception occurs.
    ''' </summary>
    Public Function hDC_CopySection_GDIplus(ByVal srcDC As IntPtr, ByVal destDC As IntPtr, Optional ByVal srcX1 As Single = 0.0#, Optional ByVal srcY1 As Single = 0.0#, Optional ByVal srcX2 As Single = -1.0#, Optional ByVal srcY2 As Single = -1.0#, Optional ByVal destX As Single = 0.0#, Optional ByVal destY As Single = 0.0#, Optional ByVal destWidth As Single = -1.0#, Optional ByVal destHeight As Single = -1.0#, Optional ByVal pasteTransparent As Boolean = False, Optional ByVal pasteAntiAlias As Boolean = False, Optional ByVal rasterOp As Integer = SRCAND, Optional ByVal transparentColor As Integer = -1) As Boolean
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)
        Dim Result As Boolean
        Dim rasterOp2 As Integer

        If pasteTransparent = True Then
            rasterOp2 = rasterOp 'pasteTransparent = transparent wrt transparent background
        Else
            rasterOp2 = SRCCOPY
        End If

        Dim srcHbmp As IntPtr, destHbmp As IntPtr
        Dim srcBmp As System.Drawing.Bitmap
        Dim graResult As System.Drawing.Graphics

        Dim width As Single
        Dim height As Single
        Dim destX2 As Single
        Dim destY2 As Single
        Dim destWidthScale As Double
        Dim destHeightScale As Double

        ' A value of -1 for either source corner selects the full DC size. Otherwise the size is
        ' the inclusive difference, using Single literals.
        If srcX2 = -1 Or srcY2 = -1 Then
            Dim tmpWidth As Integer
            Dim tmpHeight As Integer

            Call hDC_GetDimensions(srcDC, tmpWidth, tmpHeight)
            width = tmpWidth : height = tmpHeight
            srcX2 = width - 1 : srcY2 = height - 1
        Else
            width = srcX2 - srcX1 + 1! : height = srcY2 - srcY1 + 1!
        End If

        Call hDC_SetLowHigh_Single(srcX1, srcX2)
        Call hDC_SetLowHigh_Single(srcY1, srcY2)
        ' A value of -1 for either destination size copies at source size.
        If destWidth = -1 Or destHeight = -1 Then
            destWidth = width : destHeight = height
            destX2 = destWidth : destY2 = destHeight
        Else
            destX2 = destX + destWidth : destY2 = destY + destHeight
        End If

        Dim xScale As Double, yScale As Double
        ' Prevents division by zero for empty source rectangles.
        If width <= 0 Or height <= 0 Then
            xScale = 1.0 : yScale = 1.0
        Else
            xScale = destWidth / width : yScale = destHeight / height
        End If

        srcHbmp = hDC_GetHBitMap(srcDC)
        destHbmp = hDC_GetHBitMap(destDC)


        srcBmp = Bitmap.FromHbitmap(srcHbmp)
        graResult = Graphics.FromHdc(destDC)
        graResult.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
        graResult.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality

        If pasteAntiAlias Then
            graResult.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        Else
            graResult.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed
        End If
        graResult.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        Dim prevDPI As PointF = modDC.ImageDPI_Get(srcBmp)
        ' The source's DPI is matched to the destination Graphics so that pixel sizes are
        ' preserved. It is restored after drawing.
        modDC.ImageDPI_Set(srcBmp, graResult.DpiX, graResult.DpiY)

        ' An unscaled copy from the source origin uses the faster unscaled-and-clipped draw. Its
        ' coordinates are rounded by CInt.
        If width = destWidth And height = destHeight And srcX1 = 0.0 And srcY1 = 0.0 Then
            graResult.DrawImageUnscaledAndClipped(srcBmp, New Rectangle(CInt(destX), CInt(destY), CInt(width), CInt(height)))
        Else
            ' All other cases scale the source rectangle in pixels into the destination rectangle.
            graResult.DrawImage(srcBmp, New RectangleF(destX, destY, destWidth, destHeight), New RectangleF(srcX1, srcY1, width, height), GraphicsUnit.Pixel)
        End If
        Result = True

        modDC.ImageDPI_Set(srcBmp, prevDPI.X, prevDPI.Y) : graResult.Dispose() : srcBmp.Dispose()
        Return Result
    End Function


End Module
