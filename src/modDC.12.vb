' Reads and writes raw pixel bytes for device contexts and in-memory pixel arrays, and builds 8x8
' fill tiles from them. An in-memory array is described by its bytes, its bits per pixel and its
' absolute stride in bytes. ImageBytes_Create sizes a buffer and returns that stride, and the
' drawing routines take the stride back so they can clip and locate pixels. The hatch and shading
' builders create an 8x8 buffer, fill it with the background colour through ImageBytes_DrawRect,
' and then set foreground pixels, so the background must be drawn first. hDC_PutImageBytes copies
' a finished array into a DIB section; for 24 and 32 bit formats it writes the array's first row
' into the last row of DIB memory.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Module modDC
#Region "Direct Image Editing"
	''' <summary>
	''' Maps a plain bit count to the PixelFormat overload below. Only 1, 8, 16, 24 and 32 match a
	''' case, so any other count, 4 included, falls through and nothing is written. A count of 16 is
	''' treated as RGB555 and 32 as ARGB.
	''' </summary>
	Public Sub hDC_PutImageBytes(ByVal hDC As IntPtr, ByRef newBytes() As Byte, ByVal dcBPP As Integer) ' dcBPP:bitcount_bitperpixel_colordepth
		Select Case dcBPP
			Case 1 : hDC_PutImageBytes(hDC, newBytes, PixelFormat.Format1bppIndexed)
			Case 8 : hDC_PutImageBytes(hDC, newBytes, PixelFormat.Format8bppIndexed)
			Case 16 : hDC_PutImageBytes(hDC, newBytes, PixelFormat.Format16bppRgb555)
			Case 24 : hDC_PutImageBytes(hDC, newBytes, PixelFormat.Format24bppRgb)
			Case 32 : hDC_PutImageBytes(hDC, newBytes, PixelFormat.Format32bppArgb)
		End Select
	End Sub
	''' <summary>
	''' Copies newBytes into the pixel memory of the DIB selected into hDC, using the format to
	''' decide the row size and whether rows go in one block or one at a time from the bottom up.
	''' </summary>
	Public Sub hDC_PutImageBytes(ByVal hDC As IntPtr, ByRef newBytes() As Byte, ByVal dcCurrPixelFormat As PixelFormat)
		Dim hBMP As IntPtr = hDC_GetHBitMap(hDC)
		Dim dcWidth As Integer, dcHeight As Integer : hDC_GetDimensions(hDC, dcWidth, dcHeight)
		Dim dcPointer As IntPtr = hDC_GetDIBpointer(hDC)
		' Formats not listed below keep these defaults and are handled as 24-bit rows;
		' PixelFormat.Undefined is one of them.
		Dim dcBPP As Integer = 24, dcIndexed As Integer = 0
		Select Case dcCurrPixelFormat
			Case PixelFormat.Format1bppIndexed : dcIndexed = 1 : dcBPP = 1
			Case PixelFormat.Format4bppIndexed : dcIndexed = 1 : dcBPP = 4
			Case PixelFormat.Format8bppIndexed : dcIndexed = 1 : dcBPP = 8
			Case PixelFormat.Format16bppRgb555 : dcIndexed = 0 : dcBPP = 16
			Case PixelFormat.Format24bppRgb : dcIndexed = 0 : dcBPP = 24
			Case PixelFormat.Format32bppRgb, PixelFormat.Format32bppArgb : dcIndexed = 0 : dcBPP = 32
		End Select
		Dim dcStrideBytes As Integer = 0
		' Row size in bytes for this width and depth. It sets both the size of each copy and the
		' distance of each row step.
		dcStrideBytes = Image_GetBytesPerScanLine(dcWidth, dcBPP, 4)
		' A negative stride marks rows stored bottom-up in DIB memory. 24-bit formats, Undefined
		' (which defaulted to 24 bits above) and any 32-bit format are flipped here. The 1, 4, 8
		' and 16 bit formats keep a positive stride and take the single-block copy.
		If dcCurrPixelFormat = PixelFormat.Format24bppRgb And dcStrideBytes > 0 Then dcStrideBytes = dcStrideBytes * -1
		If dcCurrPixelFormat = PixelFormat.Undefined And dcBPP >= 24 And dcStrideBytes > 0 Then dcStrideBytes = dcStrideBytes * -1
		If dcBPP = 32 And dcStrideBytes > 0 Then dcStrideBytes = dcStrideBytes * -1
		If dcBPP = 1 And dcStrideBytes > 0 Then
		End If
		Dim dcStrideBytesPositive As Integer = Math.Abs(dcStrideBytes)
		Dim newBytesLength As Integer = newBytes.Length
		Dim outerArrayBytes(0) As Byte
		Dim outerArrayPtr As IntPtr = dcPointer
		If dcStrideBytes < 0 Then
			Dim newBytesOffset As Integer = 0
			Dim scanLineY As Integer = 0
			' Start at the last row in memory, at dcPointer plus stride times (height - 1). With a
			' 32-byte stride and height 5 this is 128 bytes in, so the array's first row lands
			' there and each later row is written 32 bytes lower.
			Dim scanLinePtr As IntPtr = IntPtr_Add(outerArrayPtr, (dcStrideBytesPositive * (dcHeight - 1)))
			For scanLineY = 0 To dcHeight - 1
				' Each pass copies exactly one stride from the array. newBytes must therefore hold
				' at least stride times height bytes, or Marshal.Copy throws.
				Marshal.Copy(newBytes, newBytesOffset, scanLinePtr, dcStrideBytesPositive)
				' Adding the negative stride walks the pointer one row back toward dcPointer.
				scanLinePtr = IntPtr.Add(scanLinePtr, dcStrideBytes)
				newBytesOffset += dcStrideBytesPositive
			Next
		Else
			' With a positive stride the whole array is copied in one block in its own row order.
			' Its full length is written, so it must not be longer than the DIB's pixel memory.
			Marshal.Copy(newBytes, 0, outerArrayPtr, newBytesLength)
		End If
	End Sub
	''' <summary>
	''' Byte offset of pixel (posX, posY) in a row-major array. For 1 bpp the division is floating
	''' point, so the result carries a fraction naming the bit within the byte: x 10, y 2, stride 4
	''' gives 8 + 1.25 = 9.25. Other depths use integer division for whole bytes per pixel: x 10, y
	''' 2, stride 32 at 24 bpp gives 64 + 30 = 94.
	''' </summary>
	Public Function ImageBytes_GetOffsetFromXY(ByVal posX As Integer, ByVal posY As Integer, ByVal imgBPP As Integer, ByVal imgStrideABS As Integer) As Double
		If imgBPP = 1 Then
			Return (posY * imgStrideABS) + (posX * (imgBPP / 8))
		Else
			Return ((posY * imgStrideABS) + (posX * (imgBPP \ 8)))
		End If
	End Function
#End Region

#Region "Hatching"
	''' <summary>
	''' Builds an 8x8 tile with both diagonals in patternColor1 over patternColor0. Each column gets
	''' two vertically adjacent pixels, so every step of a line shares an edge with the next one.
	''' When the tile repeats, (0,7) meets (7,0) of the neighbouring tile. The diagonals cross at
	''' (3,4) and (4,4), which are set twice with the same colour.
	''' </summary>
	Public Function ImageBytes_GetHatchPattern_8x8_CrossDiagonal( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		' Sizes the buffer and returns its stride: 8 pixels at 24 bpp give 24 bytes per row and
		' 192 bytes in all.
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		' At 1 bpp ImageBytes_Create pads each 8-pixel row to 4 bytes. The tile is reset to one
		' byte per row, 8 bytes in total, and that stride of 1 is what every drawing call below
		' receives.
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		' Background first: this fill covers the whole tile, so the foreground pixels must come
		' after it.
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		' Rising diagonal from top-right to bottom-left, two rows per column except column 0.
		ImageBytes_SetPixel(arrayBytes, 7, 0, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 7, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 7, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 0, 7, patternBPP, strideBytes, patternColor1)
		' Falling diagonal from top-left to bottom-right, two rows per column except column 7.
		ImageBytes_SetPixel(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 0, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 7, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 7, 7, patternBPP, strideBytes, patternColor1)
		Return arrayBytes
	End Function
	''' <summary>
	''' Plus-shaped tile: a full-width line on row 3 and a full-height line on column 3 in
	''' patternColor1, meeting at (3,3).
	''' </summary>
	Public Function ImageBytes_GetHatchPattern_8x8_CrossHV( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		ImageBytes_DrawHLine(arrayBytes, 0, 3, patternBPP, strideBytes, patternColor1, 8)
		ImageBytes_DrawVLine(arrayBytes, 3, 0, patternBPP, strideBytes, patternColor1, 8)
		Return arrayBytes
	End Function
	''' <summary>
	''' A single full-width line on row 3; when tiled it repeats every 8 rows.
	''' </summary>
	Public Function ImageBytes_GetHatchPattern_8x8_Horizontal( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		ImageBytes_DrawHLine(arrayBytes, 0, 3, patternBPP, strideBytes, patternColor1, 8)
		Return arrayBytes
	End Function
	''' <summary>
	''' A single full-height line on column 3; when tiled it repeats every 8 columns.
	''' </summary>
	Public Function ImageBytes_GetHatchPattern_8x8_Vertical( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		ImageBytes_DrawVLine(arrayBytes, 3, 0, patternBPP, strideBytes, patternColor1, 8)
		Return arrayBytes
	End Function
	''' <summary>
	''' Only the rising half of the cross-diagonal tile: 15 pixels from (7,0) to (0,7), with every
	''' step edge-connected so the line stays unbroken across tiles.
	''' </summary>
	Public Function ImageBytes_GetHatchPattern_8x8_DiagonalUp( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		ImageBytes_SetPixel(arrayBytes, 7, 0, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 7, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 7, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 0, 7, patternBPP, strideBytes, patternColor1)
		Return arrayBytes
	End Function
	''' <summary>
	''' Only the falling half of the cross-diagonal tile: 15 pixels from (0,0) to (7,7), two per
	''' column except column 7.
	''' </summary>
	Public Function ImageBytes_GetHatchPattern_8x8_DiagonalDown( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		ImageBytes_SetPixel(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 0, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 1, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 1, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 2, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 2, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 3, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 3, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 4, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 4, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 5, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 5, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 6, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 6, 7, patternBPP, strideBytes, patternColor1)
		ImageBytes_SetPixel(arrayBytes, 7, 7, patternBPP, strideBytes, patternColor1)
		Return arrayBytes
	End Function
	''' <summary>
	''' Approximates a fill percentage by how many of the 64 tile pixels take patternColor1.
	''' patternPct selects a band, not an exact count: zero, negative and NaN values leave the tile
	''' all patternColor0, and 100 or more fills it. The bands give these counts: under 3 gives 1
	''' pixel (about 1.6%), under 11 gives 6 (9.4%), under 21 gives 10 (15.6%), under 36 gives 20
	''' (31.3%), under 56 gives 34 (53.1%), under 81 gives 47 (73.4%) and under 100 gives 62
	''' (96.9%).
	''' </summary>
	Public Function ImageBytes_GetShadingPattern_8x8( _
		ByVal patternPct As Double, ByVal patternBPP As Integer, ByVal patternColor0 As Integer, ByVal patternColor1 As Integer) As Byte()
		Dim patternW As Integer = 8, patternH As Integer = 8
		Dim arrayBytes(0) As Byte : Dim strideBytes As Integer
		ImageBytes_Create(arrayBytes, patternW, patternH, patternBPP, strideBytes)
		If patternBPP = 1 Then strideBytes = 1 : arrayBytes = New Byte(7) {}
		ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0, 8, 8)
		If patternPct > 0 Then
			If patternPct < 3 Then
				ImageBytes_SetPixel(arrayBytes, 2, 2, patternBPP, strideBytes, patternColor1)
			ElseIf patternPct < 11 Then
				ImageBytes_SetPixel(arrayBytes, 7, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 5, 6, patternBPP, strideBytes, patternColor1)
			ElseIf patternPct < 21 Then
				ImageBytes_SetPixel(arrayBytes, 2, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 1, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 5, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 7, patternBPP, strideBytes, patternColor1)
			ElseIf patternPct < 36 Then
				ImageBytes_SetPixel(arrayBytes, 5, 0, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 1, 4, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 7, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 7, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 7, patternBPP, strideBytes, patternColor1)
			ElseIf patternPct < 56 Then
				ImageBytes_SetPixel(arrayBytes, 2, 0, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 0, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 0, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 5, 0, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 5, 1, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 5, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 2, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 5, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 3, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 4, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 1, 4, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 4, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 4, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 1, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 6, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 7, 5, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 1, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 6, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 0, 7, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 1, 7, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 2, 7, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 3, 7, patternBPP, strideBytes, patternColor1)
				ImageBytes_SetPixel(arrayBytes, 4, 7, patternBPP, strideBytes, patternColor1)
			ElseIf patternPct < 81 Then
				' The dense bands invert the approach. The whole tile is filled with
				' patternColor1, then 17 background pixels are restored (a 3x3 block plus an
				' 8-pixel cluster), leaving 47 in the foreground colour.
				ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor1, 8, 8)
				ImageBytes_SetPixel(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 1, 0, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 2, 0, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 0, 1, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 1, 1, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 2, 1, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 0, 2, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 1, 2, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 2, 2, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 5, 4, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 6, 4, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 4, 5, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 5, 5, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 6, 5, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 4, 6, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 5, 6, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 6, 6, patternBPP, strideBytes, patternColor0)
			ElseIf patternPct < 100 Then
				' Fill, then restore two isolated background pixels, leaving 62 of 64 in the
				' foreground colour.
				ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor1, 8, 8)
				ImageBytes_SetPixel(arrayBytes, 4, 4, patternBPP, strideBytes, patternColor0)
				ImageBytes_SetPixel(arrayBytes, 1, 7, patternBPP, strideBytes, patternColor0)
			Else
				ImageBytes_DrawRect(arrayBytes, 0, 0, patternBPP, strideBytes, patternColor1, 8, 8)
			End If
		End If
		Return arrayBytes
	End Function
#End Region

#Region "Draw Lines"
	''' <summary>
	''' Allocates a zeroed buffer and returns its stride. Row size is width times bpp in bits,
	''' rounded up to a multiple of 32 bits and then converted to bytes. Width 5 at 24 bpp is 120
	''' bits, padded to 128, giving 16 bytes per row; width 8 at 1 bpp is 8 bits, padded to 32,
	''' giving 4 bytes. Negative sizes are made positive. A zero width or height gives ReDim
	''' imgBytes(-1), an empty array. A zero width also returns stride 0, which the drawing routines
	''' treat as nothing to draw.
	''' </summary>
	Public Sub ImageBytes_Create( _
		ByRef imgBytes() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBPP As Integer, ByRef retStrideBytesABS As Integer)
		If imgBPP = 1 Then
		End If
		imgWidth = Math.Abs(imgWidth)
		imgHeight = Math.Abs(imgHeight)
		retStrideBytesABS = imgWidth * imgBPP
		If (retStrideBytesABS Mod 32) <> 0 Then retStrideBytesABS += (32 - (retStrideBytesABS Mod 32)) ' must be multip 32 bits
		retStrideBytesABS = retStrideBytesABS \ 8
		ReDim imgBytes(((retStrideBytesABS * imgHeight) - 1))
	End Sub
	''' <summary>
	''' Turns the fractional part of a 1 bpp offset from ImageBytes_GetOffsetFromXY into a bit
	''' index, most significant bit first: .0 is bit 7 and .875 is bit 0. For example, 9.25 gives
	''' bit 5, so pixel x 10 is the third bit of its byte.
	''' </summary>
	Private Function ImageBytes_1bit_GetBitPosFromDecimal(ByVal decimalVal As Double) As Integer
		Dim bitPos As Integer
		If decimalVal >= 1 Then
			' CInt rounds to nearest, so it can land above the value; the next line steps back to
			' make intTimes the floor. For example, 9.75 rounds to 10, drops to 9, and leaves
			' 0.75, which is bit 1.
			Dim intTimes As Integer = CInt(decimalVal)
			If intTimes > decimalVal Then intTimes -= 1
			decimalVal -= intTimes
		End If
		Select Case decimalVal
			Case 0 : bitPos = 7
			Case 0.125 : bitPos = 6
			Case 0.25 : bitPos = 5
			Case 0.375 : bitPos = 4
			Case 0.5 : bitPos = 3
			Case 0.625 : bitPos = 2
			Case 0.75 : bitPos = 1
			Case 0.875 : bitPos = 0
			' A fraction that is not an exact eighth matches no case, and bitPos keeps its default
			' of 0.
			Case Else
		End Select
		Return bitPos
	End Function
	''' <summary>
	''' Draws only horizontal or vertical lines, counting both endpoints: with equal x and y from 2
	''' to 5 it draws 4 pixels down column x. Endpoints that differ in both x and y draw nothing.
	''' When both points match, the vertical branch draws one pixel.
	''' </summary>
	Public Sub ImageBytes_DrawLine_Mod90(ByRef imageBytes() As Byte, ByVal posX1 As Integer, ByVal posY1 As Integer, ByVal posX2 As Integer, ByVal posY2 As Integer, ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer)
		If imgStrideABS = 0 Then Exit Sub
		' The lengths below are end minus start plus one, so they count the span only when the
		' first value of each pair is the lower one after these calls.
		hDC_SetLowHigh_Long(posX1, posX2) : hDC_SetLowHigh_Long(posY1, posY2)
		If posX1 = posX2 Then
			Dim lineLength As Integer = posY2 - posY1 + 1
			ImageBytes_DrawVLine(imageBytes, posX1, posY1, imgBPP, imgStrideABS, pixelColorINT, lineLength)
		ElseIf posY1 = posY2 Then
			Dim lineLength As Integer = posX2 - posX1 + 1
			ImageBytes_DrawHLine(imageBytes, posX1, posY1, imgBPP, imgStrideABS, pixelColorINT, lineLength)
		End If
	End Sub
	''' <summary>
	''' Draws lineLength pixels down column posX starting at posY, clipped to the buffer. A negative
	''' length draws upward by moving the start: posY 10 with length -3 becomes posY 7 with length
	''' 3, covering rows 7 to 9.
	''' </summary>
	Public Sub ImageBytes_DrawVLine(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer, ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer, ByVal lineLength As Integer)
		If imgStrideABS = 0 Then Exit Sub
		If lineLength < 0 Then
			posY += lineLength : lineLength = lineLength * -1
		End If
		If posX < 0 Then Exit Sub
		Dim byteDivisor As Double = imgBPP / 8
		' Pixel width is derived from the stride, so it includes row padding. Stride 24 at 24 bpp
		' gives 8 columns, but stride 4 at 1 bpp gives 32 columns even for an 8-pixel image.
		' Columns outside 0 to width-1 draw nothing.
		Dim imgWidth As Integer = CInt(imgStrideABS / byteDivisor)
		If posX > imgWidth - 1 Then Exit Sub
		' Top clip: posY -2 with length 5 becomes posY 0 with length 3.
		If posY < 0 Then lineLength += posY : posY = 0
		' Height is the number of whole rows in the array. Bottom clip: with height 8, posY 6 and
		' length 8 become length 2. A length that ends at zero or below skips the loop.
		Dim imgHeight As Integer = imageBytes.Length \ imgStrideABS
		If posY + lineLength - 1 > imgHeight - 1 Then lineLength = imgHeight - posY
		Dim i As Integer
		For i = 0 To lineLength - 1
			ImageBytes_SetPixel(imageBytes, posX, posY + i, imgBPP, imgStrideABS, pixelColorINT)
		Next
	End Sub

	''' <summary>
	''' Fills each rectangle in list order with one colour, so later rectangles overwrite earlier
	''' ones where they overlap. Coordinates and sizes pass through CInt, which rounds halves to
	''' even: X 2.5 becomes 2 and X 3.5 becomes 4. The list is only read.
	''' </summary>
	Public Sub ImageBytes_DrawRects(ByRef imageBytes() As Byte, ByRef inpRects As List(Of RectangleF), ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer)
		If imgStrideABS = 0 Then Exit Sub
		Dim i As Integer
		For i = 0 To inpRects.Count - 1
			Dim posX As Integer = CInt(inpRects(i).X) : Dim posY As Integer = CInt(inpRects(i).Y)
			Dim rectWidth As Integer = CInt(inpRects(i).Width) : Dim rectHeight As Integer = CInt(inpRects(i).Height)
			ImageBytes_DrawRect(imageBytes, posX, posY, imgBPP, imgStrideABS, pixelColorINT, rectWidth, rectHeight)
		Next
	End Sub
	''' <summary>
	''' Fills a rectangle as rectHeight horizontal lines drawn by ImageBytes_DrawHLine. Negative
	''' sizes move the origin back first: posX 10 with width -4 becomes posX 6 with width 4,
	''' covering columns 6 to 9. A zero height draws nothing.
	''' </summary>
	Public Sub ImageBytes_DrawRect(ByRef imageBytes() As Byte, ByVal posX As Integer, ByVal posY As Integer, ByVal imgBPP As Integer, ByVal imgStrideABS As Integer, ByVal pixelColorINT As Integer, ByVal rectWidth As Integer, ByVal rectHeight As Integer)
		If imgStrideABS = 0 Then Exit Sub
		If rectWidth < 0 Then posX += rectWidth : rectWidth = rectWidth * -1
		If rectHeight < 0 Then posY += rectHeight : rectHeight = rectHeight * -1
		Dim i As Integer
		For i = 0 To rectHeight - 1
			ImageBytes_DrawHLine(imageBytes, posX, posY + i, imgBPP, imgStrideABS, pixelColorINT, rectWidth)
		Next
	End Sub
#End Region

#Region "Array Manipulations"
	''' <summary>
	''' Builds a new 24 bpp Bitmap from a packed RGB array. Source rows are read with no padding,
	''' while destination rows advance by the bitmap's own stride, so its padding bytes are left
	''' alone. The bytes are written back with Image_PutBytes, and the bitmap is returned through
	''' NewImage.
	''' </summary>
	Public Sub ArrayRGB_ToImage(ByRef arrayBytesRGB() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef NewImage As Bitmap)
		Dim bmpImage As New Bitmap(imgWidth, imgHeight, PixelFormat.Format24bppRgb)
		Dim dstStride As Integer : Dim dstBytes(0) As Byte : Image_GetBytes(bmpImage, dstBytes, bmpImage.PixelFormat, dstStride)
		' Taken from the bitmap's own format, so it is always 3 here, and the source is read as 3
		' bytes per pixel.
		Dim srcChunkSize As Integer = Image.GetPixelFormatSize(bmpImage.PixelFormat) \ 8
		Dim dstChunkSize As Integer = 3
		' Only the row length is needed here, so any sign on the returned stride is dropped.
		Dim dstStridePositive As Integer = Math.Abs(dstStride)
		' For width 5 the source row is 15 bytes, while the bitmap's stride, padded to a multiple
		' of 4 bytes, is 16.
		Dim srcBytesPerScanLine As Integer = imgWidth * srcChunkSize
		Dim srcArrayIndex As Integer = 0
		Dim dstArrayIndex As Integer = 0
		Dim i_y As Integer, i_x As Integer
		Dim innerLoopSrcIndex As Integer, innerLoopDstIndex As Integer = 0
		For i_y = 0 To imgHeight - 1
			innerLoopSrcIndex = srcArrayIndex : innerLoopDstIndex = dstArrayIndex
			For i_x = 0 To imgWidth - 1
				' Red and blue swap places because 24 bpp bitmap memory stores blue first. Source
				' byte 0 goes to destination byte 2, byte 2 goes to byte 0, and green stays in the
				' middle.
				dstBytes(innerLoopDstIndex + 0) = arrayBytesRGB(innerLoopSrcIndex + 2)
				dstBytes(innerLoopDstIndex + 1) = arrayBytesRGB(innerLoopSrcIndex + 1)
				dstBytes(innerLoopDstIndex + 2) = arrayBytesRGB(innerLoopSrcIndex + 0)
				innerLoopSrcIndex += srcChunkSize : innerLoopDstIndex += dstChunkSize
			Next
			dstArrayIndex += dstStridePositive : srcArrayIndex += srcBytesPerScanLine
		Next
		Image_PutBytes(bmpImage, dstBytes)
		NewImage = bmpImage
	End Sub
	''' <summary>
	''' Copies a rectangle between two pixel buffers without scaling. Only matching depths other
	''' than 1 bpp reach the direct copy. Mixed depths and 1 bpp take the empty branch and leave the
	''' destination unchanged, and a stride of 0 on either side returns at once.
	''' </summary>
	Public Sub ImageBytes_CopySectionUnscaled(ByRef srcImageBytes() As Byte, ByVal srcImgBPP As Integer, ByVal srcImgStrideABS As Integer, ByVal srcX1 As Integer, ByVal srcY1 As Integer, ByVal srcWidth As Integer, ByVal srcHeight As Integer, _
	  ByRef dstImageBytes() As Byte, ByVal dstImgBPP As Integer, ByVal dstImgStrideABS As Integer, ByVal dstX1 As Integer, ByVal dstY1 As Integer)
		If srcImgStrideABS = 0 Or dstImgStrideABS = 0 Then Exit Sub
		If srcImgBPP <> dstImgBPP Or srcImgBPP = 1 Then
		Else
			ImageBytes_CopySectionUnscaled_DirectCopy(srcImageBytes, srcImgBPP, srcImgStrideABS, srcX1, srcY1, srcWidth, srcHeight, _
				dstImageBytes, dstImgBPP, dstImgStrideABS, dstX1, dstY1)
		End If
	End Sub
	''' <summary>
	''' Clamps are worked out in pixels and rows are located by byte offsets. The source depth is
	''' used for both buffers, which the caller only allows when it equals the destination depth.
	''' </summary>
	Private Sub ImageBytes_CopySectionUnscaled_DirectCopy(ByRef srcImageBytes() As Byte, ByVal srcImgBPP As Integer, ByVal srcImgStrideABS As Integer, ByVal srcX1 As Integer, ByVal srcY1 As Integer, ByVal srcWidth As Integer, ByVal srcHeight As Integer, _
	  ByRef dstImageBytes() As Byte, ByVal dstImgBPP As Integer, ByVal dstImgStrideABS As Integer, ByVal dstX1 As Integer, ByVal dstY1 As Integer)
		If srcImgStrideABS = 0 Or dstImgStrideABS = 0 Then Exit Sub
		Dim sO_C As Double, dO_C As Double
		Dim srcByteMul As Double = srcImgBPP / 8
		' Clamps the width to the source row: stride 24 at 24 bpp is 8 pixels, so srcX1 6 with
		' width 5 becomes width 2. The next line clamps again against the destination row in the
		' same way.
		If srcX1 + srcWidth > srcImgStrideABS / srcByteMul Then srcWidth = CInt(srcImgStrideABS / srcByteMul) - srcX1
		If dstX1 + srcWidth > dstImgStrideABS / srcByteMul Then srcWidth = CInt(dstImgStrideABS / srcByteMul) - dstX1
		' Bytes per row, rounded up when a partial byte remains. At 4 bpp, width 5 gives 2.5; CInt
		' rounds that to 2, the comparison sees 2.5 > 2, and the count becomes 3.
		Dim hDC_BytesPerScaneLine As Integer = CInt(srcByteMul * srcWidth)
		Dim nopBPSCL As Double = srcByteMul * srcWidth
		If nopBPSCL > hDC_BytesPerScaneLine Then hDC_BytesPerScaneLine += 1
		Dim i As Integer
		' Starting offsets of the top-left pixel in each buffer, kept as Double so a 1 bpp
		' fraction would survive.
		sO_C = ImageBytes_GetOffsetFromXY(srcX1, srcY1 + 0, srcImgBPP, srcImgStrideABS)
		dO_C = ImageBytes_GetOffsetFromXY(dstX1, dstY1 + 0, dstImgBPP, dstImgStrideABS)
		' Each pass moves both offsets down one row by their own strides, so source and
		' destination rows may differ in length.
		For i = 0 To srcHeight - 1
			sO_C += srcImgStrideABS : dO_C += dstImgStrideABS
		Next
	End Sub
#End Region

End Module
