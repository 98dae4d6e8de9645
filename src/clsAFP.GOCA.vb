Option Strict Off
Option Explicit On

' clsAFP: the GOCA drawing order decoders (Graphics Object Content Architecture, DR/2V).
' Each decoder takes the graphics data, the position of one drawing order (its order code) as
' found by AFPfield_ReadGOCAorder_Bytes, and that order's length. The order formats:
'   X'00'                         one byte (no operation)
'   code And X'88' = X'08'        two bytes: the code and one parameter byte (X'08'-X'0F',
'                                 X'18'-X'1F' ... X'78'-X'7F')
'   X'FE'                         extended: X'FE', a second code byte, 2-byte length, parameters
'   any other code                long: the code, a length byte, then that many parameter bytes
' Coordinates are signed 2-byte values in the drawing units of the graphics presentation space.
' Parameters missing from a short order give back 0.
Partial Class clsAFP

#Region "GOCA: helpers"

    ' Reads the order at gocaPos by the formats above, for the decoders and for
    ' AFPfield_ReadGOCAorder_Bytes alike: gives back the number of its parameter bytes present,
    ' with paramPos the first of them, gocaCode the order code (for X'FE': &HFE00 + the second
    ' code byte) and gocaLength the bytes of the whole order (to the end of the data where its
    ' length lies beyond it).
    Private Function GOCA_GetOrderParameters(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByRef paramPos As Integer,
                                             Optional ByRef gocaCode As Integer = 0, Optional ByRef gocaLength As Integer = 0) As Integer
        Dim paramCount As Integer
        If gocaData IsNot Nothing AndAlso gocaPos >= 0 AndAlso gocaPos < gocaData.Length Then
            gocaCode = gocaData(gocaPos)
            If gocaCode = &H0 Or (gocaCode And &H88) = &H8 Then
                ' no length: the No-Operation order alone, the others with one parameter byte
                paramPos = gocaPos + 1
                gocaLength = If(gocaCode = &H0, 1, 2)
                Return PTOCAdec_ClipCount(gocaData, paramPos, gocaLength - 1)
            End If
        End If
        ' the long and extended orders are laid out as the IOCA self-defining fields; an extended
        ' order whose second code byte is there (a length over 1) gets &HFE00 + that byte
        paramCount = IOCA_GetCommandParameters(gocaData, gocaPos, paramPos, , gocaCode, gocaLength)
        If gocaLength > 1 AndAlso gocaData(gocaPos) = &HFE Then gocaCode = &HFE00 Or gocaCode
        Return paramCount
    End Function

    ' The single parameter byte of a two-byte order (or the first parameter byte of a long one).
    Private Function GOCAdec_Byte(ByRef gocaData() As Byte, ByVal gocaPos As Integer) As Integer
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        Return ArrayB_GetBigEndian(gocaData, paramPos, 1, paramPos + paramCount)
    End Function

    ' Reads the 2-byte coordinate pairs from paramOffset on into the point arrays.
    Private Sub GOCAdec_Points(ByRef gocaData() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer, ByVal paramOffset As Integer, ByVal coordBytes As Integer,
                               ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        Dim pointIdx As Integer
        retPointCount = Math.Max(0, (paramCount - paramOffset) \ (2 * coordBytes))
        ReDim retPointsX(Math.Max(0, retPointCount - 1))
        ReDim retPointsY(Math.Max(0, retPointCount - 1))
        For pointIdx = 0 To retPointCount - 1
            retPointsX(pointIdx) = ArrayB_GetBigEndian(gocaData, paramPos + paramOffset + pointIdx * 2 * coordBytes, coordBytes, paramPos + paramCount, True)
            retPointsY(pointIdx) = ArrayB_GetBigEndian(gocaData, paramPos + paramOffset + pointIdx * 2 * coordBytes + coordBytes, coordBytes, paramPos + paramCount, True)
        Next pointIdx
    End Sub

    ' A graphics character string (code points of the current character set, EBCDIC) as text.
    Private Function GOCAdec_CharString(ByRef gocaData() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer) As String
        Dim textBytes() As Byte = PTOCAdec_CopyBytes(gocaData, paramPos, paramCount)
        If paramCount > 0 Then AFP_ebcdic2ascii_Bytes(textBytes, paramCount)
        Return modDC.ArrayB_GetString(textBytes, 0, paramCount)
    End Function

    ' A multiplier given as an integer byte and a fraction byte (1/256).
    Private Function GOCAdec_Multiplier(ByVal multInteger As Integer, ByVal multFraction As Integer) As Double
        Return multInteger + multFraction / 256.0
    End Function

    ' An angle of 4 bytes: 2-byte integer degrees and a 2-byte fraction.
    Private Function GOCAdec_Angle(ByRef gocaData() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer, ByVal paramOffset As Integer) As Double
        Return ArrayB_GetBigEndian(gocaData, paramPos + paramOffset, 4, paramPos + paramCount, True) / 65536.0
    End Function

#End Region

#Region "GOCA: segments, areas, images and comments"

    ''' <summary>
    ''' Begin Segment (BSG, X'70'): NAME (4 bytes, one character per byte), FLAG1 bit 1 (B'0' =
    ''' chained), FLAG2 bit 5 (prolog) and bits 3-4 (B'11' = append to an existing segment).
    ''' </summary>
    Public Sub GOCA_GetBSGinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retName As String,
                                     ByRef retChained As Boolean, ByRef retProlog As Boolean, ByRef retAppend As Boolean)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retName = modDC.ArrayB_GetString(gocaData, paramPos, Math.Min(4, paramCount))
        Dim segFlags1 As Integer = ArrayB_GetBigEndian(gocaData, paramPos + 4, 1, paramPos + paramCount)
        Dim segFlags2 As Integer = ArrayB_GetBigEndian(gocaData, paramPos + 5, 1, paramPos + paramCount)
        retChained = (segFlags1 And &H40) = 0
        retAppend = (segFlags2 And &H18) = &H18
        retProlog = (segFlags2 And &H4) <> 0
    End Sub

    ''' <summary>
    ''' Begin Area (BAR, X'68'): FLAGS bit 1 (draw the boundary) and bit 2 (fill rule: B'1' non-zero
    ''' winding, B'0' alternate).
    ''' </summary>
    Public Sub GOCA_GetBARinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retDrawBoundary As Boolean, ByRef retNonZeroWinding As Boolean)
        Dim areaFlags As Integer = GOCAdec_Byte(gocaData, gocaPos)
        retDrawBoundary = (areaFlags And &H40) <> 0
        retNonZeroWinding = (areaFlags And &H20) <> 0
    End Sub

    ''' <summary>Begin Image at Given Position (BIMG, X'D1'): position, width and height in image points.</summary>
    Public Sub GOCA_GetBIMGinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX As Integer, ByRef retY As Integer,
                                      ByRef retWidth As Integer, ByRef retHeight As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retY = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retWidth = ArrayB_GetBigEndian(gocaData, paramPos + 6, 2, paramPos + paramCount)
        retHeight = ArrayB_GetBigEndian(gocaData, paramPos + 8, 2, paramPos + paramCount)
    End Sub

    ''' <summary>Begin Image at Current Position (CBIMG, X'91'): width and height in image points.</summary>
    Public Sub GOCA_GetCBIMGinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retWidth = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount)
        retHeight = ArrayB_GetBigEndian(gocaData, paramPos + 4, 2, paramPos + paramCount)
    End Sub

    ''' <summary>Image Data (IMD, X'92'): one row of image points, one bit each, and the number of bytes.</summary>
    Public Sub GOCA_GetIMDinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retImageBytes() As Byte, ByRef retByteCount As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retImageBytes = PTOCAdec_CopyBytes(gocaData, paramPos, paramCount)
        retByteCount = paramCount
    End Sub

    ''' <summary>Comment (COMT, X'01'): the comment data, one character per byte.</summary>
    Public Sub GOCA_GetCOMTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retText As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retText = modDC.ArrayB_GetString(gocaData, paramPos, paramCount)
    End Sub

#End Region

#Region "GOCA: drawing primitives"

    ''' <summary>
    ''' Box at Given Position (BOX, X'C0'): after two flag bytes, the two opposite corners and the
    ''' optional corner rounding axes.
    ''' </summary>
    Public Sub GOCA_GetBOXinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX0 As Integer, ByRef retY0 As Integer,
                                     ByRef retX1 As Integer, ByRef retY1 As Integer, ByRef retRoundingX As Integer, ByRef retRoundingY As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX0 = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retY0 = ArrayB_GetBigEndian(gocaData, paramPos + 4, 2, paramPos + paramCount, True)
        retX1 = ArrayB_GetBigEndian(gocaData, paramPos + 6, 2, paramPos + paramCount, True)
        retY1 = ArrayB_GetBigEndian(gocaData, paramPos + 8, 2, paramPos + paramCount, True)
        retRoundingX = ArrayB_GetBigEndian(gocaData, paramPos + 10, 2, paramPos + paramCount, True)
        retRoundingY = ArrayB_GetBigEndian(gocaData, paramPos + 12, 2, paramPos + paramCount, True)
    End Sub

    ''' <summary>
    ''' Box at Current Position (CBOX, X'80'): the corner opposite the current position and the
    ''' optional corner rounding axes.
    ''' </summary>
    Public Sub GOCA_GetCBOXinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX1 As Integer, ByRef retY1 As Integer,
                                      ByRef retRoundingX As Integer, ByRef retRoundingY As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX1 = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retY1 = ArrayB_GetBigEndian(gocaData, paramPos + 4, 2, paramPos + paramCount, True)
        retRoundingX = ArrayB_GetBigEndian(gocaData, paramPos + 6, 2, paramPos + paramCount, True)
        retRoundingY = ArrayB_GetBigEndian(gocaData, paramPos + 8, 2, paramPos + paramCount, True)
    End Sub

    ''' <summary>Line at Given Position (LINE, X'C1'): the start point and the end points.</summary>
    Public Sub GOCA_GetLINEinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX0 As Integer, ByRef retY0 As Integer,
                                      ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX0 = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retY0 = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        GOCAdec_Points(gocaData, paramPos, paramCount, 4, 2, retPointsX, retPointsY, retPointCount)
    End Sub

    ''' <summary>Line at Current Position (CLINE, X'81'): the end points.</summary>
    Public Sub GOCA_GetCLINEinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer,
                                       ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        GOCAdec_Points(gocaData, paramPos, paramCount, 0, 2, retPointsX, retPointsY, retPointCount)
    End Sub

    ''' <summary>
    ''' Relative Line at Given Position (RLINE, X'E1'): the start point and the end point offsets
    ''' (one signed byte each, every offset from the previous end point).
    ''' </summary>
    Public Sub GOCA_GetRLINEinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX0 As Integer, ByRef retY0 As Integer,
                                       ByRef retOffsetsX() As Integer, ByRef retOffsetsY() As Integer, ByRef retPointCount As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX0 = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retY0 = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        GOCAdec_Points(gocaData, paramPos, paramCount, 4, 1, retOffsetsX, retOffsetsY, retPointCount)
    End Sub

    ''' <summary>Relative Line at Current Position (CRLINE, X'A1'): the end point offsets.</summary>
    Public Sub GOCA_GetCRLINEinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer,
                                        ByRef retOffsetsX() As Integer, ByRef retOffsetsY() As Integer, ByRef retPointCount As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        GOCAdec_Points(gocaData, paramPos, paramCount, 0, 1, retOffsetsX, retOffsetsY, retPointCount)
    End Sub

    ''' <summary>Fillet at Given Position (FLT, X'C5'): the start point and the control/end points.</summary>
    Public Sub GOCA_GetFLTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX0 As Integer, ByRef retY0 As Integer,
                                     ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        GOCA_GetLINEinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retX0, retY0, retPointsX, retPointsY, retPointCount)
    End Sub

    ''' <summary>Fillet at Current Position (CFLT, X'85'): the control/end points.</summary>
    Public Sub GOCA_GetCFLTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer,
                                      ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        GOCA_GetCLINEinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retPointsX, retPointsY, retPointCount)
    End Sub

    ''' <summary>Marker at Given Position (MRK, X'C2'): the marker positions.</summary>
    Public Sub GOCA_GetMRKinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer,
                                     ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        GOCA_GetCLINEinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retPointsX, retPointsY, retPointCount)
    End Sub

    ''' <summary>Marker at Current Position (CMRK, X'82'): the marker positions after the current one.</summary>
    Public Sub GOCA_GetCMRKinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer,
                                      ByRef retPointsX() As Integer, ByRef retPointsY() As Integer, ByRef retPointCount As Integer)
        GOCA_GetCLINEinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retPointsX, retPointsY, retPointCount)
    End Sub

    ''' <summary>Character String at Given Position (CHST, X'C3'): the position and the text.</summary>
    Public Sub GOCA_GetCHSTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX As Integer, ByRef retY As Integer, ByRef retText As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retY = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retText = GOCAdec_CharString(gocaData, paramPos + Math.Min(4, paramCount), Math.Max(0, paramCount - 4))
    End Sub

    ''' <summary>Character String at Current Position (CCHST, X'83'): the text.</summary>
    Public Sub GOCA_GetCCHSTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retText As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retText = GOCAdec_CharString(gocaData, paramPos, paramCount)
    End Sub

#End Region

#Region "GOCA: arcs"

    ''' <summary>
    ''' Full Arc at Given Position (FARC, X'C7'): the centre and the multiplier's integer (MH) and
    ''' fraction (MFR, 1/256) parts.
    ''' </summary>
    Public Sub GOCA_GetFARCinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retCenterX As Integer, ByRef retCenterY As Integer,
                                      ByRef retMultInteger As Integer, ByRef retMultFraction As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retCenterX = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retCenterY = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retMultInteger = ArrayB_GetBigEndian(gocaData, paramPos + 4, 1, paramPos + paramCount)
        retMultFraction = ArrayB_GetBigEndian(gocaData, paramPos + 5, 1, paramPos + paramCount)
    End Sub

    ''' <summary>Full Arc at Current Position (CFARC, X'87'): MH and MFR.</summary>
    Public Sub GOCA_GetCFARCinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retMultInteger As Integer, ByRef retMultFraction As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retMultInteger = ArrayB_GetBigEndian(gocaData, paramPos, 1, paramPos + paramCount)
        retMultFraction = ArrayB_GetBigEndian(gocaData, paramPos + 1, 1, paramPos + paramCount)
    End Sub

    ''' <summary>
    ''' Partial Arc at Given Position (PARC, X'E3'): the start point (a line is drawn to it), the
    ''' centre, the multiplier, and the start and sweep angles in degrees.
    ''' </summary>
    Public Sub GOCA_GetPARCinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX As Integer, ByRef retY As Integer,
                                      ByRef retCenterX As Integer, ByRef retCenterY As Integer, ByRef retMultiplier As Double, ByRef retStartAngle As Double, ByRef retSweepAngle As Double)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retY = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        GOCAdec_ArcTail(gocaData, paramPos + Math.Min(4, paramCount), Math.Max(0, paramCount - 4), retCenterX, retCenterY, retMultiplier, retStartAngle, retSweepAngle)
    End Sub

    ''' <summary>Partial Arc at Current Position (CPARC, X'A3'): the centre, multiplier and angles.</summary>
    Public Sub GOCA_GetCPARCinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retCenterX As Integer, ByRef retCenterY As Integer,
                                       ByRef retMultiplier As Double, ByRef retStartAngle As Double, ByRef retSweepAngle As Double)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        GOCAdec_ArcTail(gocaData, paramPos, paramCount, retCenterX, retCenterY, retMultiplier, retStartAngle, retSweepAngle)
    End Sub

    ' XCENT, YCENT, MH, MFR, START, SWEEP: the part shared by PARC and CPARC.
    Private Sub GOCAdec_ArcTail(ByRef gocaData() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer, ByRef retCenterX As Integer, ByRef retCenterY As Integer,
                                ByRef retMultiplier As Double, ByRef retStartAngle As Double, ByRef retSweepAngle As Double)
        retCenterX = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retCenterY = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retMultiplier = GOCAdec_Multiplier(ArrayB_GetBigEndian(gocaData, paramPos + 4, 1, paramPos + paramCount), ArrayB_GetBigEndian(gocaData, paramPos + 5, 1, paramPos + paramCount))
        retStartAngle = GOCAdec_Angle(gocaData, paramPos, paramCount, 6)
        retSweepAngle = GOCAdec_Angle(gocaData, paramPos, paramCount, 10)
    End Sub

    ''' <summary>
    ''' Set Arc Parameters (SAP, X'22'): P, Q, R and S in that order; the major axis end point is
    ''' (P, S), the minor one (R, Q).
    ''' </summary>
    Public Sub GOCA_GetSAPinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retP As Integer, ByRef retQ As Integer,
                                     ByRef retR As Integer, ByRef retS As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retP = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retQ = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
        retR = ArrayB_GetBigEndian(gocaData, paramPos + 4, 2, paramPos + paramCount, True)
        retS = ArrayB_GetBigEndian(gocaData, paramPos + 6, 2, paramPos + paramCount, True)
    End Sub

#End Region

#Region "GOCA: attributes"

    ''' <summary>Set Current Position (SCP, X'21'): the new current position.</summary>
    Public Sub GOCA_GetSCPinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX As Integer, ByRef retY As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retX = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True)
        retY = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True)
    End Sub

    ''' <summary>Set Character Angle (SCA, X'34'): the baseline direction vector.</summary>
    Public Sub GOCA_GetSCAinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX As Integer, ByRef retY As Integer)
        GOCA_GetSCPinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retX, retY)
    End Sub

    ''' <summary>Set Character Shear (SCH, X'35'): the shear vector (HX, HY).</summary>
    Public Sub GOCA_GetSCHinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retX As Integer, ByRef retY As Integer)
        GOCA_GetSCPinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retX, retY)
    End Sub

    ''' <summary>
    ''' Set Character Cell (SCC, X'33'): cell width and height, with their optional 1/65536
    ''' fractions.
    ''' </summary>
    Public Sub GOCA_GetSCCinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retWidth As Double, ByRef retHeight As Double)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retWidth = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount, True) + ArrayB_GetBigEndian(gocaData, paramPos + 4, 2, paramPos + paramCount) / 65536.0
        retHeight = ArrayB_GetBigEndian(gocaData, paramPos + 2, 2, paramPos + paramCount, True) + ArrayB_GetBigEndian(gocaData, paramPos + 6, 2, paramPos + paramCount) / 65536.0
    End Sub

    ''' <summary>Set Marker Cell (SMC, X'37'): marker cell width and height.</summary>
    Public Sub GOCA_GetSMCinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer)
        GOCA_GetSCPinfo_Bytes(gocaData, gocaPos, gocaOrderLen, retWidth, retHeight)
    End Sub

    ''' <summary>Set Color (SCOL, X'0A'): the colour code and its name.</summary>
    Public Sub GOCA_GetSCOLinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retColor As Integer, ByRef retColorName As String)
        retColor = GOCAdec_Byte(gocaData, gocaPos)
        retColorName = AFP_ColorCode2ColorName(retColor)
    End Sub

    ''' <summary>Set Extended Color (SECOL, X'26'): the 2-byte colour code.</summary>
    Public Sub GOCA_GetSECOLinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retColor As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retColor = ArrayB_GetBigEndian(gocaData, paramPos, 2, paramPos + paramCount)
    End Sub

    ''' <summary>Set Process Color (SPCOL, X'B2'): the colour as red, green and blue.</summary>
    Public Sub GOCA_GetSPCOLinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        Dim colorSpace As Byte
        Dim compValues() As Integer = Nothing
        PTOCAdec_ColorSpec(gocaData, paramPos, paramCount, colorSpace, compValues, retRed, retGreen, retBlue)
    End Sub

    ''' <summary>Set Fractional Line Width (SFLW, X'11'): the line width multiplier (MH + MFR/256).</summary>
    Public Sub GOCA_GetSFLWinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retWidth As Double)
        Dim paramPos As Integer
        Dim paramCount As Integer = GOCA_GetOrderParameters(gocaData, gocaPos, paramPos)
        retWidth = GOCAdec_Multiplier(ArrayB_GetBigEndian(gocaData, paramPos, 1, paramPos + paramCount), ArrayB_GetBigEndian(gocaData, paramPos + 1, 1, paramPos + paramCount))
    End Sub

    ''' <summary>Set Line Width (SLW, X'19'): the line width multiplier.</summary>
    Public Sub GOCA_GetSLWinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retWidth As Integer)
        retWidth = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Line Type (SLT, X'18'): the line type code.</summary>
    Public Sub GOCA_GetSLTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retLineType As Integer)
        retLineType = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Line End (SLE, X'1A'): the line end code.</summary>
    Public Sub GOCA_GetSLEinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retLineEnd As Integer)
        retLineEnd = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Line Join (SLJ, X'1B'): the line join code.</summary>
    Public Sub GOCA_GetSLJinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retLineJoin As Integer)
        retLineJoin = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Mix (SMX, X'0C'): the foreground mix mode.</summary>
    Public Sub GOCA_GetSMXinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retMix As Integer)
        retMix = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Background Mix (BMX, X'0D'): the background mix mode.</summary>
    Public Sub GOCA_GetBMXinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retMix As Integer)
        retMix = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Character Direction (SCD, X'3A'): the direction code.</summary>
    Public Sub GOCA_GetSCDinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retDirection As Integer)
        retDirection = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Character Precision (SCR, X'39'): the precision.</summary>
    Public Sub GOCA_GetSCRinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retPrecision As Integer)
        retPrecision = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Character Set (SCS, X'38'): the local identifier of the character set.</summary>
    Public Sub GOCA_GetSCSinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retCharSetLID As Integer)
        retCharSetLID = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Marker Precision (SMP, X'3B'): the precision.</summary>
    Public Sub GOCA_GetSMPinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retPrecision As Integer)
        retPrecision = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Marker Set (SMS, X'3C'): the local identifier of the marker set.</summary>
    Public Sub GOCA_GetSMSinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retMarkerSetLID As Integer)
        retMarkerSetLID = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Marker Symbol (SMT, X'29'): the marker symbol code.</summary>
    Public Sub GOCA_GetSMTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retMarkerType As Integer)
        retMarkerType = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Pattern Set (SPS, X'08'): the local identifier of the pattern set.</summary>
    Public Sub GOCA_GetSPSinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retPatternSetLID As Integer)
        retPatternSetLID = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

    ''' <summary>Set Pattern Symbol (SPT, X'28'): the pattern symbol code.</summary>
    Public Sub GOCA_GetSPTinfo_Bytes(ByRef gocaData() As Byte, ByVal gocaPos As Integer, ByVal gocaOrderLen As Integer, ByRef retPatternType As Integer)
        retPatternType = GOCAdec_Byte(gocaData, gocaPos)
    End Sub

#End Region

End Class
