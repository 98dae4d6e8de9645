' clsAFP: the bars of a bar code object (BCOCA) as rectangles, for the renderer's
' AFP2DC_DrawBBC_3: Code 39, Interleaved 2 of 5 and Code 128.
Partial Class clsAFP

    Private Const AFPobj_Code39Chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%*"

    ''' <summary>Code 39: nine elements a character (bar first), 1 = wide.</summary>
    Private Shared ReadOnly AFPobj_Code39Bars() As String = {
        "000110100", "100100001", "001100001", "101100000", "000110001", "100110000", "001110000", "000100101", "100100100", "001100100",
        "100001001", "001001001", "101001000", "000011001", "100011000", "001011000", "000001101", "100001100", "001001100", "000011100",
        "100000011", "001000011", "101000010", "000010011", "100010010", "001010010", "000000111", "100000110", "001000110", "000010110",
        "110000001", "011000001", "111000000", "010010001", "110010000", "011010000", "010000101", "110000100", "011000100", "010101000",
        "010100010", "010001010", "000101010", "010010100"}

    ''' <summary>Interleaved 2 of 5: five elements a digit, 1 = wide.</summary>
    Private Shared ReadOnly AFPobj_I2of5Bars() As String = {"00110", "10001", "01001", "11000", "00101", "10100", "01100", "00011", "10010", "01010"}

    ''' <summary>Code 128: module widths of the six elements of values 0 to 106 (106 = stop, with
    ''' its final bar).</summary>
    Private Const AFPobj_Code128Widths As String =
        "212222222122222221121223121322131222122213122312132212221213221312231212112232122132122231113222123122123221223211221132" &
        "221231213212223112312131311222321122321221312212322112322211212123212321232121111323131123131321112313132113132311211313" &
        "231113231311112133112331132131113123113321133121313121211331231131213113213311213131311123311321331121312113312311332111" &
        "314111221411431111111224111422121124121421141122141221112214112412122114122411142112142211241211221114413111241112134111" &
        "111242121142121241114212124112124211411212421112421211212141214121412121111143111341131141114113114311411113411311113141" &
        "1141313111414111312114122112142112322331112"

    ''' <summary>Adds the bars of a run of elements (bar, space, bar, ...) given as widths.</summary>
    Private Sub AFPobj_AddBars(ByVal widths As List(Of Double), ByRef x As Double, ByVal barHeight As Double, ByVal boxes As List(Of RectangleF))
        For i As Integer = 0 To widths.Count - 1
            If i Mod 2 = 0 Then boxes.Add(New RectangleF(CSng(x), 0, CSng(widths(i)), CSng(barHeight)))
            x = x + widths(i)
        Next
    End Sub

    ''' <summary>Reads the bar code object (BBC ... EBC) at afpFileOffset and gives its bars as
    ''' rectangles in the units of its BDD (retDimX, retDimY per inch), from the symbol's origin;
    ''' the bar colour, whether the BDA asks for human-readable text (1) , the symbol's origin
    ''' in the object area (BDA), the area's rotation (OBP, degrees), the symbology's name, the
    ''' message (ASCII) and the bytes read. False when it is no bar code object or its
    ''' symbology is not one of those drawn here.</summary>
    Public Function AFPread_BBC_GetRectangles(ByVal afpFileNumber As Long, ByVal afpFileOffset As Long, ByVal afpFileLength As Long, ByRef retBytesRead As Long, ByRef retBoxes As List(Of RectangleF),
                                              ByRef retDimX As Integer, ByRef retDimY As Integer, ByRef retRed As Integer, ByRef retGreen As Integer, ByRef retBlue As Integer, ByRef retHRIpresent As Integer,
                                              ByRef retRefX As Integer, ByRef retRefY As Integer, ByRef retRotation As Integer, ByRef retCodeScheme As String, ByRef retMessage As String) As Boolean
        Dim fields As List(Of AFPobj_FieldRef) = Nothing
        Dim nextOffset As Long
        Dim bcWidth As Integer, bcHeight As Integer, bcType As Integer = -1, bcModifier As Integer, fontID As Integer, colorCode As Integer
        Dim moduleWidth As Double, elementHeight As Double, heightMult As Integer, wideRatio As Double
        Dim message As String = ""
        If retBoxes Is Nothing Then retBoxes = New List(Of RectangleF)
        retBytesRead = 0
        If afpFileOffset < 1 Or afpFileOffset > afpFileLength Then Return False
        If Not AFPobj_ReadObject(afpFileNumber, afpFileOffset, fields, nextOffset) OrElse fields(0).FieldType <> &HD3A8EB Then Return False
        retBytesRead = nextOffset - afpFileOffset
        For Each fr As AFPobj_FieldRef In fields
            Dim fieldBytes() As Byte = AFPobj_FieldBytes(afpFileNumber, fr)
            Select Case fr.FieldType
                Case &HD3AC6B 'OBP
                    Dim x As Integer, y As Integer, yRot As Integer, cx As Integer, cy As Integer, cxRot As Integer, cyRot As Integer
                    AFP_GetOBPinfo_Bytes(fieldBytes, x, y, retRotation, yRot, cx, cy, cxRot, cyRot, 0)
                Case &HD3A6EB 'BDD
                    AFP_GetBDDinfo_Bytes(fieldBytes, fr.Length, retDimX, retDimY, bcWidth, bcHeight, bcType, bcModifier, fontID, colorCode, moduleWidth, elementHeight, heightMult, wideRatio)
                Case &HD3EEEB 'BDA
                    Dim hri As Boolean, hriAbove As Boolean, hriBelow As Boolean, asterisk As Boolean
                    Dim bdaData(0) As Byte, bdaDataLen As Integer
                    AFP_GetBDAinfo_Bytes(fieldBytes, fr.Length, bcType, hri, hriAbove, hriBelow, asterisk, retRefX, retRefY, bdaData, bdaDataLen)
                    retHRIpresent = If(hri, 1, 0)
                    message = AFP_ebcdic2ascii_String(modDC.ArrayB_GetString(bdaData, 0, Math.Min(bdaDataLen, bdaData.Length)))
            End Select
        Next
        Dim rgbValue As Integer = AFP_ColorCode2ColorRGB(colorCode, 0, 0, 0)
        retRed = rgbValue And &HFF
        retGreen = (rgbValue >> 8) And &HFF
        retBlue = (rgbValue >> 16) And &HFF
        retCodeScheme = BCOCA_GetBarcodeTypeString(bcType)
        retMessage = message
        If retDimX < 1 Or retDimY < 1 Then Return False

        ' Element sizes in BDD units; 65535 and 255 are "not given" (as the renderer reads them).
        If heightMult = 65535 Or heightMult < 1 Then heightMult = 1
        If elementHeight = 65535 Or elementHeight <= 0 Then elementHeight = 0.3
        If wideRatio = 65535 Or wideRatio < 2 Then wideRatio = 2.25
        If moduleWidth = 255 Or moduleWidth <= 0 Then moduleWidth = 0.013
        Dim narrow As Double = moduleWidth * retDimX
        Dim wide As Double = narrow * wideRatio
        Dim barHeight As Double = elementHeight * heightMult * retDimY
        Dim widths As New List(Of Double)
        Dim pos As Double = 0
        Select Case bcType
            Case 1 'Code 39, start and stop "*", modifier 2: with the modulo 43 check character
                Dim text As String = UCase(message)
                Dim sum As Integer = 0
                For Each c As Char In text
                    If AFPobj_Code39Chars.IndexOf(c) < 0 Or c = "*"c Then Return False
                    sum = sum + AFPobj_Code39Chars.IndexOf(c)
                Next
                If bcModifier = 2 Then text = text & AFPobj_Code39Chars.Chars(sum Mod 43)
                text = "*" & text & "*"
                For i As Integer = 0 To text.Length - 1
                    For Each e As Char In AFPobj_Code39Bars(AFPobj_Code39Chars.IndexOf(text.Chars(i)))
                        widths.Add(If(e = "1"c, wide, narrow))
                    Next
                    If i < text.Length - 1 Then widths.Add(narrow)
                Next
            Case 12 'Interleaved 2 of 5, modifier 2: with the modulo 10 check digit; a leading 0 makes the count even
                Dim digits As String = message
                If Not System.Text.RegularExpressions.Regex.IsMatch(digits, "^[0-9]+$") Then Return False
                If bcModifier = 2 Then
                    Dim sum As Integer = 0
                    For i As Integer = 0 To digits.Length - 1
                        sum = sum + Val(digits.Chars(digits.Length - 1 - i)) * If(i Mod 2 = 0, 3, 1)
                    Next
                    digits = digits & CStr((10 - sum Mod 10) Mod 10)
                End If
                If digits.Length Mod 2 = 1 Then digits = "0" & digits
                widths.AddRange({narrow, narrow, narrow, narrow})
                For i As Integer = 0 To digits.Length - 1 Step 2
                    Dim barsOf As String = AFPobj_I2of5Bars(CInt(Val(digits.Chars(i))))
                    Dim spacesOf As String = AFPobj_I2of5Bars(CInt(Val(digits.Chars(i + 1))))
                    For k As Integer = 0 To 4
                        widths.Add(If(barsOf.Chars(k) = "1"c, wide, narrow))
                        widths.Add(If(spacesOf.Chars(k) = "1"c, wide, narrow))
                    Next
                Next
                widths.AddRange({wide, narrow, narrow})
            Case 17 'Code 128: subset C for an even count of digits, else subset B
                Dim values As New List(Of Integer)
                If message.Length >= 2 AndAlso message.Length Mod 2 = 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(message, "^[0-9]+$") Then
                    values.Add(105)
                    For i As Integer = 0 To message.Length - 1 Step 2
                        values.Add(CInt(message.Substring(i, 2)))
                    Next
                Else
                    values.Add(104)
                    For Each c As Char In message
                        If AscW(c) < 32 Or AscW(c) > 127 Then Return False
                        values.Add(AscW(c) - 32)
                    Next
                End If
                Dim check As Integer = values(0)
                For i As Integer = 1 To values.Count - 1
                    check = check + i * values(i)
                Next
                values.Add(check Mod 103)
                values.Add(106)
                For Each v As Integer In values
                    Dim elementCount As Integer = If(v = 106, 7, 6)
                    For Each e As Char In AFPobj_Code128Widths.Substring(v * 6, elementCount)
                        widths.Add(narrow * Val(e))
                    Next
                Next
            Case Else
                Return False
        End Select
        AFPobj_AddBars(widths, pos, barHeight, retBoxes)
        Return True
    End Function

End Class
