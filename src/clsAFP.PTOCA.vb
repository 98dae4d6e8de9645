Option Strict Off
Option Explicit On

' clsAFP: the PTOCA control sequence decoders (Presentation Text Object Content Architecture).
' Each decoder takes the PTX data and the position of one control sequence, as handed on by
' AFPfield_ReadControlSequence_Bytes: the position may point at the escape sequence 2B D3 of an
' unchained sequence or at its length byte. A sequence is: LENGTH (1 byte, counting itself and
' the type byte), TYPE (1 byte, odd when chained), then LENGTH - 2 parameter bytes. Parameters
' that are missing from a short sequence give back 0 (or the architected default).
Partial Class clsAFP

#Region "PTOCA: helpers shared by the PTOCA, GOCA and IOCA decoders"

    ' Finds the first parameter byte of the control sequence at ptxPos and gives back the number
    ' of parameter bytes present (the length byte less 2, cut to the bytes at hand).
    Private Function PTOCAdec_Params(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef paramPos As Integer) As Integer
        Dim csPos As Integer = ptxPos
        paramPos = ptxPos
        If ptxData Is Nothing OrElse csPos < 0 Then Return 0
        If csPos + 1 < ptxData.Length AndAlso ptxData(csPos) = &H2B AndAlso ptxData(csPos + 1) = &HD3 Then csPos = csPos + 2
        If csPos + 1 >= ptxData.Length Then paramPos = ptxData.Length : Return 0
        paramPos = csPos + 2
        Return PTOCAdec_ClipCount(ptxData, paramPos, CInt(ptxData(csPos)) - 2)
    End Function

    ' Cuts a parameter byte count to the bytes left in the array after paramPos.
    Private Function PTOCAdec_ClipCount(ByRef dataBytes() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer) As Integer
        If paramCount > dataBytes.Length - paramPos Then paramCount = dataBytes.Length - paramPos
        If paramCount < 0 Then paramCount = 0
        Return paramCount
    End Function

    ' Copies paramCount bytes from paramPos into a new array.
    Private Function PTOCAdec_CopyBytes(ByRef dataBytes() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer) As Byte()
        If paramCount < 0 Then paramCount = 0
        Dim retBytes(paramCount - 1) As Byte
        If paramCount > 0 Then Array.Copy(dataBytes, paramPos, retBytes, 0, paramCount)
        Return retBytes
    End Function

    ' Decodes the colour specification shared by PTOCA SEC and GOCA SPCOL: COLSPCE at offset 1,
    ' COLSIZE1..4 (bits of each component; bytes for highlight colours) at offsets 6..9 and the component values from offset
    ' 10. Gives back the colour space, the component values and the colour as red, green, blue.
    Private Sub PTOCAdec_ColorSpec(ByRef dataBytes() As Byte, ByVal paramPos As Integer, ByVal paramCount As Integer, ByRef retColorSpace As Byte,
                                   ByRef retValues() As Integer, ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer)
        Dim compSizes(3) As Integer
        Dim compIdx As Integer
        Dim valueOffset As Integer = 10
        ReDim retValues(3)
        retColorSpace = CByte(ArrayB_GetBigEndian(dataBytes, paramPos + 1, 1, paramPos + paramCount))
        For compIdx = 0 To 3
            compSizes(compIdx) = ArrayB_GetBigEndian(dataBytes, paramPos + 6 + compIdx, 1, paramPos + paramCount)
            Dim compBytes As Integer = (compSizes(compIdx) + 7) \ 8
            If retColorSpace = &H6 Then compBytes = compSizes(compIdx) ' highlight: sizes in bytes
            If compBytes > 4 Then compBytes = 4
            If compBytes > 0 Then
                retValues(compIdx) = ArrayB_GetBigEndian(dataBytes, paramPos + valueOffset, compBytes, paramPos + paramCount, compBytes = 4)
                valueOffset = valueOffset + compBytes
            End If
        Next compIdx
        PTOCAdec_ColorToRGB(retColorSpace, retValues, compSizes, retRed, retGreen, retBlue)
    End Sub

    ' Component value of compBits bits scaled to 0..255.
    Private Function PTOCAdec_Scale255(ByVal compValue As Integer, ByVal compBits As Integer) As Integer
        If compBits <= 0 Then Return 0
        If compBits >= 31 Then compBits = 31
        Dim maxValue As Double = (2.0 ^ compBits) - 1
        Return CInt(Math.Max(0, Math.Min(255, Math.Round(compValue * 255.0 / maxValue))))
    End Function

    ' The colour of a colour space (MO:DCA/PTOCA codes: 01 RGB, 04 CMYK, 06 highlight, 08 CIELAB,
    ' 40 standard OCA) as red, green and blue.
    Private Sub PTOCAdec_ColorToRGB(ByVal colorSpace As Byte, ByRef compValues() As Integer, ByRef compSizes() As Integer,
                                    ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer)
        Select Case colorSpace
            Case &H1 ' RGB
                retRed = PTOCAdec_Scale255(compValues(0), compSizes(0))
                retGreen = PTOCAdec_Scale255(compValues(1), compSizes(1))
                retBlue = PTOCAdec_Scale255(compValues(2), compSizes(2))
            Case &H4 ' CMYK
                Dim cyanV As Integer = PTOCAdec_Scale255(compValues(0), compSizes(0))
                Dim magentaV As Integer = PTOCAdec_Scale255(compValues(1), compSizes(1))
                Dim yellowV As Integer = PTOCAdec_Scale255(compValues(2), compSizes(2))
                Dim blackV As Integer = PTOCAdec_Scale255(compValues(3), compSizes(3))
                retRed = CInt((255 - cyanV) * (255 - blackV) / 255)
                retGreen = CInt((255 - magentaV) * (255 - blackV) / 255)
                retBlue = CInt((255 - yellowV) * (255 - blackV) / 255)
            Case &H6 ' highlight colour: index, coverage % (100 when absent); shown as a grey of that coverage
                Dim coveragePct As Integer = 100
                If compSizes(1) > 0 Then coveragePct = Math.Min(100, compValues(1))
                retRed = CInt(255 - 255 * coveragePct / 100)
                retGreen = retRed
                retBlue = retRed
            Case &H8 ' CIELAB (D50): L 0..100 scaled to the component size, a and b signed
                Dim labL As Double = compValues(0) * 100.0 / Math.Max(1.0, (2.0 ^ Math.Max(1, compSizes(0))) - 1)
                Dim labA As Double = PTOCAdec_SignedOf(compValues(1), compSizes(1))
                Dim labB As Double = PTOCAdec_SignedOf(compValues(2), compSizes(2))
                PTOCAdec_LabToRGB(labL, labA, labB, retRed, retGreen, retBlue)
            Case &H40 ' standard OCA named colour
                Dim rgbValue As Integer = AFP_ColorCode2ColorRGB(compValues(0), 0, 0, 0)
                retRed = rgbValue And &HFF
                retGreen = (rgbValue >> 8) And &HFF
                retBlue = (rgbValue >> 16) And &HFF
            Case Else
                retRed = 0 : retGreen = 0 : retBlue = 0
        End Select
    End Sub

    Private Function PTOCAdec_SignedOf(ByVal compValue As Integer, ByVal compBits As Integer) As Integer
        If compBits <= 0 OrElse compBits >= 31 Then Return compValue
        If compValue >= (1 << (compBits - 1)) Then Return compValue - (1 << compBits)
        Return compValue
    End Function

    Private Sub PTOCAdec_LabToRGB(ByVal labL As Double, ByVal labA As Double, ByVal labB As Double, ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer)
        Dim fy As Double = (labL + 16) / 116
        Dim fx As Double = fy + labA / 500
        Dim fz As Double = fy - labB / 200
        Dim xyzX As Double = 0.9642 * PTOCAdec_LabInverse(fx)
        Dim xyzY As Double = 1.0 * PTOCAdec_LabInverse(fy)
        Dim xyzZ As Double = 0.8249 * PTOCAdec_LabInverse(fz)
        ' D50 XYZ to linear sRGB (Bradford-adapted matrix)
        Dim linR As Double = 3.1339 * xyzX - 1.6169 * xyzY - 0.4906 * xyzZ
        Dim linG As Double = -0.9788 * xyzX + 1.9161 * xyzY + 0.0335 * xyzZ
        Dim linB As Double = 0.0719 * xyzX - 0.2289 * xyzY + 1.4052 * xyzZ
        retRed = PTOCAdec_Gamma255(linR)
        retGreen = PTOCAdec_Gamma255(linG)
        retBlue = PTOCAdec_Gamma255(linB)
    End Sub

    Private Function PTOCAdec_LabInverse(ByVal fValue As Double) As Double
        If fValue > 6.0 / 29.0 Then Return fValue * fValue * fValue
        Return 3 * (6.0 / 29.0) ^ 2 * (fValue - 4.0 / 29.0)
    End Function

    Private Function PTOCAdec_Gamma255(ByVal linValue As Double) As Integer
        linValue = Math.Max(0.0, Math.Min(1.0, linValue))
        If linValue <= 0.0031308 Then
            linValue = 12.92 * linValue
        Else
            linValue = 1.055 * linValue ^ (1 / 2.4) - 0.055
        End If
        Return CInt(Math.Round(linValue * 255))
    End Function

#End Region

#Region "PTOCA: position and spacing"

    ''' <summary>Absolute Move Inline (AMI, X'C6'): the new inline coordinate. AMB, RMI, RMB, SIM
    ''' and SBI hold the same signed 2-byte parameter and are read by it.</summary>
    Public Sub PTOCA_GetAMIinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retDisplacement As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retDisplacement = ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount, True)
    End Sub

    ''' <summary>Absolute Move Baseline (AMB, X'D2'): the new baseline coordinate.</summary>
    Public Sub PTOCA_GetAMBinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retDisplacement As Integer)
        PTOCA_GetAMIinfo_Bytes(ptxData, ptxPos, retDisplacement)
    End Sub

    ''' <summary>Relative Move Inline (RMI, X'C8'): the signed inline increment.</summary>
    Public Sub PTOCA_GetRMIinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retIncrement As Integer)
        PTOCA_GetAMIinfo_Bytes(ptxData, ptxPos, retIncrement)
    End Sub

    ''' <summary>Relative Move Baseline (RMB, X'D4'): the signed baseline increment.</summary>
    Public Sub PTOCA_GetRMBinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retIncrement As Integer)
        PTOCA_GetAMIinfo_Bytes(ptxData, ptxPos, retIncrement)
    End Sub

    ''' <summary>Set Inline Margin (SIM, X'C0'): the inline margin.</summary>
    Public Sub PTOCA_GetSIMinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retMargin As Integer)
        PTOCA_GetAMIinfo_Bytes(ptxData, ptxPos, retMargin)
    End Sub

    ''' <summary>Set Baseline Increment (SBI, X'D0'): the distance between baselines.</summary>
    Public Sub PTOCA_GetSBIinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retIncrement As Integer)
        PTOCA_GetAMIinfo_Bytes(ptxData, ptxPos, retIncrement)
    End Sub

    ''' <summary>Set Variable Space Character Increment (SVI, X'C4'): the space character increment (X'FFFF': the font's own).</summary>
    Public Sub PTOCA_GetSVIinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retIncrement As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retIncrement = ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount, False, &HFFFF)
    End Sub

    ''' <summary>
    ''' Set Intercharacter Adjustment (SIA, X'C2'): ADJSTMNT, made negative when DIRECTN (optional,
    ''' X'01') asks for a decrement.
    ''' </summary>
    Public Sub PTOCA_GetSIAinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retAdjustment As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retAdjustment = ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount)
        If ArrayB_GetBigEndian(ptxData, paramPos + 2, 1, paramPos + paramCount) = 1 Then retAdjustment = -retAdjustment
    End Sub

    ''' <summary>
    ''' Set Text Orientation (STO, X'F6'): the inline and baseline orientations in degrees (each a
    ''' 2-byte value whose first 9 bits hold the degrees, e.g. X'2D00' = 90).
    ''' </summary>
    Public Sub PTOCA_GetSTOinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retILorientation As Integer, ByRef retBLorientation As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retILorientation = (ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount) >> 7) Mod 360
        retBLorientation = (ArrayB_GetBigEndian(ptxData, paramPos + 2, 2, paramPos + paramCount, False, &H2D00) >> 7) Mod 360
    End Sub

    ''' <summary>
    ''' Temporary Baseline Move (TBM, X'78'): DIRECTN X'00' returns to the established baseline
    ''' (retIsMove False); X'01' moves away from the I axis (retDelta = +INCRMENT), X'02' toward it
    ''' (retDelta = -INCRMENT).
    ''' </summary>
    Public Sub PTOCA_GetTBMinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retDelta As Integer, ByRef retIsMove As Boolean)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        Dim moveDirection As Integer = ArrayB_GetBigEndian(ptxData, paramPos, 1, paramPos + paramCount)
        Dim moveIncrement As Integer = ArrayB_GetBigEndian(ptxData, paramPos + 2, 2, paramPos + paramCount)
        Select Case moveDirection
            Case 1
                retDelta = moveIncrement
                retIsMove = True
            Case 2
                retDelta = -moveIncrement
                retIsMove = True
            Case Else
                retDelta = 0
                retIsMove = False
        End Select
    End Sub

#End Region

#Region "PTOCA: rules, text and fonts"

    ''' <summary>
    ''' Draw Baseline Rule (DBR, X'E6'): RLENGTH (signed) and the integer part of RWIDTH (3 bytes,
    ''' optional; 0 when absent).
    ''' </summary>
    Public Sub PTOCA_GetDBRinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retLength As Integer, ByRef retWidth As Integer)
        PTOCA_GetDIRinfo_Bytes(ptxData, ptxPos, retLength, retWidth)
    End Sub

    ''' <summary>Draw Inline Rule (DIR, X'E4'): RLENGTH (signed) and the integer part of RWIDTH.</summary>
    Public Sub PTOCA_GetDIRinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retLength As Integer, ByRef retWidth As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retLength = ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount, True)
        retWidth = ArrayB_GetBigEndian(ptxData, paramPos + 2, 2, paramPos + paramCount, True)
    End Sub

    ''' <summary>Transparent Data (TRN, X'DA'): the code points and their number.</summary>
    Public Sub PTOCA_GetTRNinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retTextBytes() As Byte, ByRef retTextLength As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retTextBytes = PTOCAdec_CopyBytes(ptxData, paramPos, paramCount)
        retTextLength = paramCount
    End Sub

    ''' <summary>
    ''' Repeat String (RPS, X'EE'): RPTDATA and its number of bytes, and RLENGTH, the number of
    ''' bytes to be presented by repeating RPTDATA.
    ''' </summary>
    Public Sub PTOCA_GetRPSinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retTextBytes() As Byte, ByRef retTextLength As Integer, ByRef retRepeatLength As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retRepeatLength = ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount)
        retTextLength = Math.Max(0, paramCount - 2)
        retTextBytes = PTOCAdec_CopyBytes(ptxData, paramPos + 2, retTextLength)
    End Sub

    ''' <summary>No Operation (NOP, X'F8'): the ignored data, one character per byte (not converted).</summary>
    Public Sub PTOCA_GetNOPinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retText As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retText = modDC.ArrayB_GetString(ptxData, paramPos, paramCount)
    End Sub

    ''' <summary>Set Coded Font Local (SCFL, X'F0'): the local font identifier. BSU and ESU hold
    ''' the same 1-byte parameter and are read by it.</summary>
    Public Sub PTOCA_GetSCFLinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retFontLID As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        retFontLID = ArrayB_GetBigEndian(ptxData, paramPos, 1, paramPos + paramCount)
    End Sub

    ''' <summary>Begin Suppression (BSU, X'F2'): the suppression identifier.</summary>
    Public Sub PTOCA_GetBSUinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retSuppressionLID As Integer)
        PTOCA_GetSCFLinfo_Bytes(ptxData, ptxPos, retSuppressionLID)
    End Sub

    ''' <summary>End Suppression (ESU, X'F4'): the suppression identifier.</summary>
    Public Sub PTOCA_GetESUinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retSuppressionLID As Integer)
        PTOCA_GetSCFLinfo_Bytes(ptxData, ptxPos, retSuppressionLID)
    End Sub

    ''' <summary>
    ''' Overstrike (OVS, X'72'): BYPSIDEN (X'00' ends overstriking; X'08' bypass RMI, X'04' bypass
    ''' AMI, X'02' bypass space characters, X'01' no bypass) and OVERCHAR.
    ''' </summary>
    Public Sub PTOCA_GetOVSinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retCharValue As Integer, ByRef retEnabled As Boolean,
                                      ByRef retBypassRMI As Boolean, ByRef retBypassAMI As Boolean, ByRef retBypassSpace As Boolean)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        PTOCA_GetUSCinfo_Bytes(ptxData, ptxPos, retEnabled, retBypassRMI, retBypassAMI, retBypassSpace)
        retCharValue = ArrayB_GetBigEndian(ptxData, paramPos + 1, 2, paramPos + paramCount)
    End Sub

    ''' <summary>Underscore (USC, X'76'): BYPSIDEN, as for the overstrike, which reads it here.</summary>
    Public Sub PTOCA_GetUSCinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retEnabled As Boolean,
                                      ByRef retBypassRMI As Boolean, ByRef retBypassAMI As Boolean, ByRef retBypassSpace As Boolean)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        Dim bypassFlags As Integer = ArrayB_GetBigEndian(ptxData, paramPos, 1, paramPos + paramCount)
        retEnabled = (bypassFlags And &HF) <> 0
        retBypassRMI = (bypassFlags And &H8) <> 0
        retBypassAMI = (bypassFlags And &H4) <> 0
        retBypassSpace = (bypassFlags And &H2) <> 0
    End Sub

#End Region

#Region "PTOCA: colour"

    ''' <summary>
    ''' Set Text Color (STC, X'74'): FRGCOLOR, a named colour, given as red, green, blue and its name.
    ''' </summary>
    Public Sub PTOCA_GetSTCinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer, ByRef retColorName As String)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        Dim colorCode As Integer = ArrayB_GetBigEndian(ptxData, paramPos, 2, paramPos + paramCount, False, &HFFFF)
        Dim rgbValue As Integer = AFP_ColorCode2ColorRGB(colorCode, 0, 0, 0)
        retRed = rgbValue And &HFF
        retGreen = (rgbValue >> 8) And &HFF
        retBlue = (rgbValue >> 16) And &HFF
        retColorName = AFP_ColorCode2ColorName(colorCode)
    End Sub

    ''' <summary>
    ''' Set Extended Text Color (SEC, X'80'): the colour space (01 RGB, 04 CMYK, 06 highlight,
    ''' 08 CIELAB, 40 standard OCA), its component values and the colour as red, green, blue.
    ''' </summary>
    Public Sub PTOCA_GetSECinfo_Bytes(ByRef ptxData() As Byte, ByVal ptxPos As Integer, ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer,
                                      ByRef retColorSpace As Byte, ByRef retValue1 As Integer, ByRef retValue2 As Integer, ByRef retValue3 As Integer, ByRef retValue4 As Integer)
        Dim paramPos As Integer
        Dim paramCount As Integer = PTOCAdec_Params(ptxData, ptxPos, paramPos)
        Dim compValues() As Integer = Nothing
        PTOCAdec_ColorSpec(ptxData, paramPos, paramCount, retColorSpace, compValues, retRed, retGreen, retBlue)
        retValue1 = compValues(0)
        retValue2 = compValues(1)
        retValue3 = compValues(2)
        retValue4 = compValues(3)
    End Sub

#End Region

End Class
