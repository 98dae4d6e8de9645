Option Strict Off
Option Explicit On

Partial Friend Class clsAFP

    '===========================================================================================
    '   COLOURS
    '===========================================================================================

    ''' <summary>
    ''' The colour (as RGB()) of an AFP colour code of the Standard OCA colour value table (X'0001'
    ''' blue ... X'0010' brown, X'FF00' to X'FF08'), also split into cRed, cGreen and cBlue; unknown
    ''' codes give black. The table is the one the IPDS reader uses (modIPDS).
    ''' </summary>
    Public Function AFP_ColorCode2ColorRGB(ByVal afpColorCode As Integer, ByRef cRed As Integer,
                                           ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer
        Return modIPDS.IPDS_ColorCode2ColorRGB(afpColorCode, cRed, cGreen, cBlue)
    End Function

    ''' <summary>The name ("BLUE", "BROWN", "UNKNOWN"...) of a Standard OCA colour code.</summary>
    Public Function AFP_ColorCode2ColorName(ByVal afpColorCode As Integer) As String
        Return modIPDS.IPDS_ColorCode2ColorName(afpColorCode)
    End Function

    ''' <summary>The colour of the 1-byte colour of the GOCA Set Color order (the same values).</summary>
    Public Function GOCA_ColorCode2ColorRGB(ByVal gocaColorCode As Integer, ByRef cRed As Integer,
                                            ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer
        Return AFP_ColorCode2ColorRGB(gocaColorCode, cRed, cGreen, cBlue)
    End Function

    ''' <summary>The colour of the 2-byte colour of the GOCA Set Extended Color order.</summary>
    Public Function GOCA_ExtendedColorCode2ColorRGB(ByVal gocaColorCode As Integer, ByRef cRed As Integer,
                                                    ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer
        Return AFP_ColorCode2ColorRGB(gocaColorCode, cRed, cGreen, cBlue)
    End Function

    ''' <summary>The name of a colour space code of the colour specifications (PTOCA SEC, OBD, PGD, IDD).</summary>
    Public Function ColorSpaceCodeToName(ByVal colorSpaceCode As Integer) As String
        Select Case colorSpaceCode
            Case &H1 : Return "RGB"
            Case &H4 : Return "CMYK"
            Case &H6 : Return "Highlight"
            Case &H8 : Return "CIELAB"
            Case &H40 : Return "Standard OCA"
        End Select
        Return "Unknown (" & colorSpaceCode & ")"
    End Function

    '===========================================================================================
    '   GOCA LINES, MARKERS, PATTERNS AND DIRECTIONS
    '===========================================================================================

    ' GDI pen styles, end caps and joins, and hatch styles (the numbering of modDC's HS_ values)
    Private Const AFPcodes_PS_SOLID As Integer = 0
    Private Const AFPcodes_PS_DASH As Integer = 1
    Private Const AFPcodes_PS_DOT As Integer = 2
    Private Const AFPcodes_PS_DASHDOT As Integer = 3
    Private Const AFPcodes_PS_DASHDOTDOT As Integer = 4
    Private Const AFPcodes_PS_NULL As Integer = 5
    Private Const AFPcodes_PS_ENDCAP_ROUND As Integer = &H0
    Private Const AFPcodes_PS_ENDCAP_SQUARE As Integer = &H100
    Private Const AFPcodes_PS_ENDCAP_FLAT As Integer = &H200
    Private Const AFPcodes_PS_JOIN_ROUND As Integer = &H0
    Private Const AFPcodes_PS_JOIN_BEVEL As Integer = &H1000
    Private Const AFPcodes_PS_JOIN_MITER As Integer = &H2000
    Private Const AFPcodes_HS_HORIZONTAL As Integer = 0
    Private Const AFPcodes_HS_VERTICAL As Integer = 1
    Private Const AFPcodes_HS_FDIAGONAL As Integer = 2
    Private Const AFPcodes_HS_BDIAGONAL As Integer = 3
    Private Const AFPcodes_HS_SOLID As Integer = 8
    Private Const AFPcodes_HS_DENSE1 As Integer = 9
    Private Const AFPcodes_HS_NOSHADE As Integer = 17

    ''' <summary>The GOCA line type (Set Line Type) as a GDI pen style.</summary>
    Public Function AFP_GetGOCALineTypeAsGDILineType(ByVal gocaLineType As Integer) As Integer
        Select Case gocaLineType
            Case 1, 4 : Return AFPcodes_PS_DOT           'dotted, double dotted
            Case 2, 5 : Return AFPcodes_PS_DASH          'short dashed, long dashed
            Case 3 : Return AFPcodes_PS_DASHDOT
            Case 6 : Return AFPcodes_PS_DASHDOTDOT
            Case 8 : Return AFPcodes_PS_NULL             'invisible
        End Select
        Return AFPcodes_PS_SOLID                         'default, solid
    End Function

    ''' <summary>The GOCA line end (Set Line End) as a GDI end cap; the default is flat.</summary>
    Public Function AFP_GetGOCALineEndAsGDILineEnd(ByVal gocaLineEnd As Integer) As Integer
        Select Case gocaLineEnd
            Case 2 : Return AFPcodes_PS_ENDCAP_SQUARE
            Case 3 : Return AFPcodes_PS_ENDCAP_ROUND
        End Select
        Return AFPcodes_PS_ENDCAP_FLAT
    End Function

    ''' <summary>The GOCA line join (Set Line Join) as a GDI join; the default is miter.</summary>
    Public Function AFP_GetGOCALineJoinAsGDILineJoin(ByVal gocaLineJoin As Integer) As Integer
        Select Case gocaLineJoin
            Case 1 : Return AFPcodes_PS_JOIN_BEVEL
            Case 2 : Return AFPcodes_PS_JOIN_ROUND
        End Select
        Return AFPcodes_PS_JOIN_MITER
    End Function

    ''' <summary>
    ''' The GOCA pattern symbol (Set Pattern Symbol) as a hatch style: dotted densities 1 to 8 as
    ''' the dense styles 1 to 8, the line patterns as the hatch lines, no shading and blank as no
    ''' shade, default and solid as solid.
    ''' </summary>
    Public Function AFP_GetGOCApatternTypeAsHatchStyle(ByVal gocaPatternType As Integer) As Integer
        Select Case gocaPatternType
            Case 1 To 8 : Return AFPcodes_HS_DENSE1 + gocaPatternType - 1
            Case 9 : Return AFPcodes_HS_VERTICAL
            Case 10 : Return AFPcodes_HS_HORIZONTAL
            Case 11, 12 : Return AFPcodes_HS_BDIAGONAL   'bottom left to top right
            Case 13, 14 : Return AFPcodes_HS_FDIAGONAL   'top left to bottom right
            Case 15, 64 : Return AFPcodes_HS_NOSHADE
        End Select
        Return AFPcodes_HS_SOLID
    End Function

    Public Function AFP_GetGOCALineTypeCodeString(ByVal gocaLineType As Integer) As String
        Select Case gocaLineType
            Case 0 : Return "Default"
            Case 1 : Return "Dotted"
            Case 2 : Return "Short Dashed"
            Case 3 : Return "Dash Dot"
            Case 4 : Return "Double Dotted"
            Case 5 : Return "Long Dashed"
            Case 6 : Return "Dash Double Dot"
            Case 7 : Return "Solid"
            Case 8 : Return "Invisible"
        End Select
        Return AFPcodes_Unknown(gocaLineType)
    End Function

    Public Function AFP_GetGOCAlineEndTypeCodeString(ByVal gocaLineEnd As Integer) As String
        Select Case gocaLineEnd
            Case 0 : Return "Default"
            Case 1 : Return "Flat"
            Case 2 : Return "Square"
            Case 3 : Return "Round"
        End Select
        Return AFPcodes_Unknown(gocaLineEnd)
    End Function

    Public Function AFP_GetGOCAlineJoinTypeCodeString(ByVal gocaLineJoin As Integer) As String
        Select Case gocaLineJoin
            Case 0 : Return "Default"
            Case 1 : Return "Bevel"
            Case 2 : Return "Round"
            Case 3 : Return "Miter"
        End Select
        Return AFPcodes_Unknown(gocaLineJoin)
    End Function

    Public Function AFP_GetGOCAmarkerTypeCodeString(ByVal gocaMarkerType As Integer) As String
        Select Case gocaMarkerType
            Case 0 : Return "Default"
            Case 1 : Return "Cross"
            Case 2 : Return "Plus"
            Case 3 : Return "Diamond"
            Case 4 : Return "Square"
            Case 5 : Return "Six-point Star"
            Case 6 : Return "Eight-point Star"
            Case 7 : Return "Solid Diamond"
            Case 8 : Return "Solid Square"
            Case 9 : Return "Dot"
            Case 10 : Return "Small Circle"
            Case 64 : Return "Blank"
        End Select
        Return AFPcodes_Unknown(gocaMarkerType)
    End Function

    Public Function AFP_GetGOCApatternTypeCodeString(ByVal gocaPatternType As Integer) As String
        Select Case gocaPatternType
            Case 0 : Return "Default"
            Case 1 To 8 : Return "Dotted Density " & gocaPatternType
            Case 9 : Return "Vertical Lines"
            Case 10 : Return "Horizontal Lines"
            Case 11 : Return "Diagonal Lines 1 (Bottom Left to Top Right)"
            Case 12 : Return "Diagonal Lines 2 (Bottom Left to Top Right)"
            Case 13 : Return "Diagonal Lines 1 (Top Left to Bottom Right)"
            Case 14 : Return "Diagonal Lines 2 (Top Left to Bottom Right)"
            Case 15 : Return "No Shading"
            Case 16 : Return "Solid Shading"
            Case 64 : Return "Blank"
        End Select
        Return AFPcodes_Unknown(gocaPatternType)
    End Function

    ''' <summary>The character direction of the GOCA Set Character Direction order.</summary>
    Public Function AFP_GetGOCAdirectionCodeString(ByVal gocaDirection As Integer) As String
        Select Case gocaDirection
            Case 0 : Return "Default"
            Case 1 : Return "Left to Right"
            Case 2 : Return "Top to Bottom"
            Case 3 : Return "Right to Left"
            Case 4 : Return "Bottom to Top"
        End Select
        Return AFPcodes_Unknown(gocaDirection)
    End Function

    Private Function AFPcodes_Unknown(ByVal theCode As Integer) As String
        Return "Unknown (" & theCode & ")"
    End Function

    '===========================================================================================
    '   OBJECTS, RESOURCES, IMAGES, BAR CODES AND FONTS
    '===========================================================================================

    ''' <summary>The object type byte of the Include Object field.</summary>
    Public Function AFP_GetIOBobjectTypeString(ByVal iobObjectType As Integer) As String
        Select Case iobObjectType
            Case &H5F : Return "Page Segment"
            Case &H92 : Return "Other Object Data"
            Case &HBB : Return "Graphics (GOCA)"
            Case &HEB : Return "Bar Code (BCOCA)"
            Case &HFB : Return "Image (IOCA)"
        End Select
        Return AFPcodes_Unknown(iobObjectType)
    End Function

    ''' <summary>
    ''' The resource type: a resource object type code (Begin Resource, Resource Object Type
    ''' triplet), or the identifier of the Begin field that starts the resource.
    ''' </summary>
    Public Function AFP_GetResourceTypeString(ByVal resourceType As Integer) As String
        Dim shortName As String = "", fieldName As String = ""
        Select Case resourceType
            Case &H3 : Return "Graphics (GOCA) Object"
            Case &H5 : Return "Bar Code (BCOCA) Object"
            Case &H6 : Return "Image (IOCA) Object"
            Case &H40 : Return "Font Character Set"
            Case &H41 : Return "Code Page"
            Case &H42 : Return "Coded Font"
            Case &H92 : Return "Object Container"
            Case &HA8 : Return "Document"
            Case &HFB : Return "Page Segment"
            Case &HFC : Return "Overlay"
            Case &HFE : Return "Form Map"
        End Select
        AFP_GetFieldExplanation(resourceType, shortName, fieldName, 0)
        If Left(fieldName, 6) = "Begin " Then Return Mid(fieldName, 7)
        Return AFPcodes_Unknown(resourceType)
    End Function

    ''' <summary>The image-to-object area mapping option (MIO, MGO, MBC, MCD, Mapping Option triplet).</summary>
    Public Function AFP_GetImageMappingCodeString(ByVal mappingCode As Integer) As String
        Select Case mappingCode
            Case &H0 : Return "Position"
            Case &H10 : Return "Position and Trim"
            Case &H20 : Return "Scale to Fit"
            Case &H30 : Return "Center and Trim"
            Case &H41 : Return "Image Point-to-Pel"
            Case &H42 : Return "Image Point-to-Pel with Double Dot"
            Case &H50 : Return "Replicate and Trim"
            Case &H60 : Return "Scale to Fill"
            Case &H70 : Return "UP3i Print Data"
        End Select
        Return AFPcodes_Unknown(mappingCode)
    End Function

    ''' <summary>The compression algorithm of the IOCA Image Encoding Parameter.</summary>
    Public Function AFP_GetIOCAencodingString(ByVal encodingCode As Integer) As String
        Select Case encodingCode
            Case &H1 : Return "IBM MMR (Modified Modified Read)"
            Case &H3 : Return "No Compression"
            Case &H6 : Return "RL4 (Run Length 4)"
            Case &H8 : Return "ABIC (Bilevel Q-Coder)"
            Case &H9 : Return "TIFF Algorithm 2"
            Case &HA : Return "Concatenated ABIC"
            Case &HB : Return "Color Compression"
            Case &HC : Return "TIFF PackBits"
            Case &HD : Return "TIFF LZW"
            Case &H20 : Return "Solid Fill Rectangle"
            Case &H80 : Return "G3 MH (Modified Huffman)"
            Case &H81 : Return "G3 MR (Modified Read)"
            Case &H82 : Return "G4 MMR (Modified Modified Read)"
            Case &H83 : Return "JPEG"
            Case &H84 : Return "JBIG2"
        End Select
        Return AFPcodes_Unknown(encodingCode)
    End Function

    ''' <summary>The colour model of the IOCA IDE Structure Parameter.</summary>
    Public Function AFP_GetIOCAcolorModelCodeString(ByVal colorModelCode As Integer) As String
        Select Case colorModelCode
            Case &H1 : Return "RGB"
            Case &H2 : Return "YCrCb"
            Case &H4 : Return "CMYK"
            Case &H12 : Return "YCbCr"
        End Select
        Return AFPcodes_Unknown(colorModelCode)
    End Function

    ''' <summary>The bar code type of the BCOCA Bar Code Data Descriptor.</summary>
    Public Function BCOCA_GetBarcodeTypeString(ByVal barcodeType As Integer) As String
        Select Case barcodeType
            Case 1 : Return "Code 39 (3-of-9)"
            Case 2 : Return "MSI (Modified Plessey)"
            Case 3 : Return "UPC/CGPC Version A"
            Case 5 : Return "UPC/CGPC Version E"
            Case 6 : Return "UPC Two-digit Supplemental"
            Case 7 : Return "UPC Five-digit Supplemental"
            Case 8 : Return "EAN-8"
            Case 9 : Return "EAN-13"
            Case 10 : Return "Industrial 2-of-5"
            Case 11 : Return "Matrix 2-of-5"
            Case 12 : Return "Interleaved 2-of-5"
            Case 13 : Return "Codabar 2-of-7"
            Case 17 : Return "Code 128"
            Case 22 : Return "EAN Two-digit Supplemental"
            Case 23 : Return "EAN Five-digit Supplemental"
            Case 24 : Return "POSTNET"
            Case 26 : Return "RM4SCC"
            Case 27 : Return "Japan Postal Bar Code"
            Case 28 : Return "Data Matrix"
            Case 29 : Return "MaxiCode"
            Case 30 : Return "PDF417"
            Case 31 : Return "Australia Post Bar Code"
            Case 32 : Return "QR Code"
            Case 33 : Return "Code 93"
            Case 34 : Return "Intelligent Mail Bar Code"
            Case 35 : Return "Royal Mail RED TAG"
            Case 36 : Return "GS1 DataBar"
        End Select
        Return AFPcodes_Unknown(barcodeType)
    End Function

    ''' <summary>The pattern technology of the FOCA Font Control field.</summary>
    Public Function FOCA_GetFontTechnologyCodeString(ByVal technologyCode As Integer) As String
        Select Case technologyCode
            Case &H5 : Return "Laser Matrix N-bit Wide (Raster)"
            Case &H1E : Return "CID Keyed Outline"
            Case &H1F : Return "Type 1 PFB Outline"
        End Select
        Return AFPcodes_Unknown(technologyCode)
    End Function

    ''' <summary>
    ''' The object type that an object type OID names (Object Classification triplet, BOC), from the
    ''' registered MO:DCA object types 1.3.18.0.4.1.1.n; another OID is given in dotted form. The
    ''' OID may come as its encoded bytes (a byte string, with or without the X'06' tag and length),
    ''' as hexadecimal text of them, or dotted.
    ''' </summary>
    Public Function AFP_GetObjTypeStr_FromTypeOID(ByVal typeOID As String) As String
        Dim dotted As String = AFPcodes_OIDtoDotted(typeOID)
        Const registered As String = "1.3.18.0.4.1.1."
        If Left(dotted, Len(registered)) = registered Then
            Select Case Val(Mid(dotted, Len(registered) + 1))
                Case 5 : Return "IOCA FS10"
                Case 11 : Return "IOCA FS11"
                Case 12 : Return "IOCA FS45"
                Case 13 : Return "EPS"
                Case 14 : Return "TIFF"
                Case 15 : Return "COM Set-up"
                Case 16 : Return "Tape Label Set-up"
                Case 17 : Return "DIB, Windows Version"
                Case 18 : Return "DIB, OS/2 PM Version"
                Case 19 : Return "PCX"
                Case 20 : Return "Color Mapping Table (CMT)"
                Case 22 : Return "GIF"
                Case 23 : Return "AFPC JPEG Subset"
                Case 24 : Return "AnaStak Control Record"
                Case 25 : Return "PDF Single-page Object"
                Case 26 : Return "PDF Resource Object"
                Case 34 : Return "PCL Page Object"
                Case 45 : Return "IOCA FS42"
                Case 46 : Return "Resident Color Profile Resource Object"
                Case 47 : Return "IOCA FS45 Tile Resource"
                Case 48 : Return "EPS with Transparency"
                Case 49 : Return "PDF with Transparency"
                Case 51 : Return "TrueType/OpenType Font"
                Case 53 : Return "TrueType/OpenType Font Collection"
                Case 54 : Return "Resource Access Table"
                Case 55 : Return "IOCA FS40"
                Case 56 : Return "UP3i Print Data"
                Case 57 : Return "Color Management Resource (CMR)"
                Case 58 : Return "JPEG2000 (JP2) File Format"
                Case 60 : Return "TIFF without Transparency"
                Case 61 : Return "TIFF Multiple Image File"
                Case 62 : Return "TIFF Multiple Image without Transparency File"
                Case 63 : Return "PDF Multiple Page File"
                Case 64 : Return "PDF Multiple Page with Transparency File"
                Case 65 : Return "PNG File Format"
                Case 66 : Return "AFPC TIFF Subset"
            End Select
        End If
        Return dotted
    End Function

    ''' <summary>The media type OID of the Map Media Type field, in dotted form (see AFP_GetObjTypeStr_FromTypeOID).</summary>
    Public Function AFP_GetMediaOIDcodeString(ByVal mediaOID As String) As String
        Return AFPcodes_OIDtoDotted(mediaOID)
    End Function

    ' An OID (encoded bytes, hexadecimal text of them, or dotted) in dotted form: "1.3.18.0.4.1.1.14".
    Private Function AFPcodes_OIDtoDotted(ByVal theOID As String) As String
        Dim oidBytes As New List(Of Byte)
        Dim i As Integer
        Dim isHex As Boolean
        Dim sb As New System.Text.StringBuilder
        Dim component As Long = 0

        If String.IsNullOrEmpty(theOID) Then Return ""
        If theOID Like "#*.#*" And Not theOID Like "*[!0-9.]*" Then Return theOID

        isHex = (Len(theOID) Mod 2 = 0) And Not UCase(theOID) Like "*[!0-9A-F]*"
        If isHex Then
            For i = 1 To Len(theOID) Step 2
                oidBytes.Add(CByte(Val("&H" & Mid(theOID, i, 2))))
            Next i
        Else
            For i = 0 To theOID.Length - 1
                oidBytes.Add(AFPcore_CharByte(theOID.Chars(i)))
            Next i
        End If
        ' the X'06' tag and its length byte
        If oidBytes.Count > 2 AndAlso oidBytes(0) = 6 AndAlso oidBytes(1) = oidBytes.Count - 2 Then oidBytes.RemoveRange(0, 2)
        If oidBytes.Count = 0 Then Return ""

        ' the first byte holds the first two components, 40 * first + second
        sb.Append(oidBytes(0) \ 40 & "." & oidBytes(0) Mod 40)
        For i = 1 To oidBytes.Count - 1
            component = component * 128 + (oidBytes(i) And &H7F)
            If (oidBytes(i) And &H80) = 0 Then
                sb.Append("." & component)
                component = 0
            End If
        Next i
        Return sb.ToString
    End Function

    '===========================================================================================
    '   NUMBERS AND COORDINATES
    '===========================================================================================

    ''' <summary>
    ''' The binary digits of decValue, as many whole bytes as it takes ("00000101" for 5), the highest
    ''' bit first, or the lowest first with reverseBits.
    ''' </summary>
    Public Function AFP_Dec2Bin(ByVal decValue As Long, Optional ByVal reverseBits As Boolean = False) As String
        Dim binStr As String = Convert.ToString(decValue, 2)
        If Len(binStr) Mod 8 <> 0 Then binStr = New String("0"c, 8 - Len(binStr) Mod 8) & binStr
        If reverseBits Then binStr = StrReverse(binStr)
        Return binStr
    End Function

    ''' <summary>
    ''' The page coordinates (from the top left corner) of the inline/baseline position
    ''' coordinateIL, coordinateBL of text with the inline and baseline directions RotationIL and
    ''' RotationBL (0, 90, 180, 270) on a page pageWidth by pageHeight: the inverse of the
    ''' renderer's AFP2DC_GetIBfromXY.
    ''' </summary>
    Public Sub AFPcoordinate_GetXYfromIB(ByVal coordinateIL As Double, ByVal coordinateBL As Double,
                                         ByVal RotationIL As Integer, ByVal RotationBL As Integer,
                                         ByVal pageWidth As Integer, ByVal pageHeight As Integer,
                                         ByRef coordinateX As Double, ByRef coordinateY As Double)
        coordinateX = coordinateIL
        coordinateY = coordinateBL
        Select Case RotationIL
            Case 0
                If RotationBL = 270 Then coordinateY = pageHeight - coordinateBL
            Case 90
                coordinateY = coordinateIL
                coordinateX = coordinateBL
                If RotationBL = 180 Then coordinateX = pageWidth - coordinateBL
            Case 180
                coordinateX = pageWidth - coordinateIL
                If RotationBL = 270 Then coordinateY = pageHeight - coordinateBL
            Case 270
                coordinateY = pageHeight - coordinateIL
                coordinateX = coordinateBL
                If RotationBL = 180 Then coordinateX = pageWidth - coordinateBL
        End Select
    End Sub

End Class
