Option Strict Off
Option Explicit On

Partial Friend Class clsConvert_AFP2DC
   Implements System.IDisposable

   ''' <summary>
   ''' Draws the bars at (bddXpos, bddYpos) on barcodeDC and returns the drawn width and the bar
   ''' height in pixels.
   ''' </summary>
   Private Sub AFP2DC_DrawBBC_RM4SCC(ByVal barcodeDC As System.IntPtr, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
      ' v1.0.7.8: get barcode as RM4SCC
      ' From BaseBarCodeOCR: Royal Mail 4 State Customer Code, Delivery Point Suffix (RM4SCC) - modified 4-CON
      ' ======================================================================================================================================================================================
      ' Modif to support rotated barcode rendering through bdcXOffset, bdcYOffset, bdcAngle
      ' v1.0.9.2 : ModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio added
      ' ======================================================================================================================================================================================

      ' INITIAL TEXT to be printed here should look like this:
      '
      ' 0357860126

      ' NO much error checking in the function here.

      ' Modifications (D parameter) = 1: Drawing without modifications (no check character, no start/stop bars)
      '><><><><><><><><><><><><><><><><

      ' Modifications (D parameter) = any other value:
      '>>>><>><>><>>>><>>><>>><>>><>><>><<><>><<><>><<><<><<
      ' The check character is appended, and the whole code is framed by an 'A' start bar and an 'F' stop bar.
      ' Every character is drawn as 4 bars, from LEFT TO RIGHT, as given in the table below.
      '
      ' The CRC is calculated based on the complete RM-4SCC string


      ' <<==== PARAMS INITIALIZATION ====>>

      If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
      ' 65535 for a Double, or 255 for the module width, is replaced by a default. The height
      ' default also resets the multiplier to 1.0.
      If bddElementHeight_Inches = 65535 Then
         bddElementHeightMult = 1.0
         bddElementHeight_Inches = 0.19  ' '0.06" x 3.13333 or quivialent
      End If
      If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.0
      If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.019

      Dim bddRecHeightPix As Double
      Dim barProperW As Double
      Dim barProperH As Double
      Dim spacing As Double
      Dim barSpace As Double

      bddRecHeightPix = bddElementHeight_Inches * bddDPIy
      barProperH = CInt(bddRecHeightPix)

      barProperW = CInt(bddModuleWidth_Inches * bddDPIx)

      ' With the defaults at 300 dpi the height is 0.19 × 300 = 57 px, the bar width CInt(5.7) = 6
      ' px and the pitch CInt(11.4) = 11 px, which leaves a 5 px gap. CInt rounds halves to even.
      barSpace = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)  ' pitch from one bar to the next

      ' <<        ROYAL MAIL: R M 4 S C C       >>
      ' << BAR CODE TABLE FOR ALL CHARs 0 -> 9, A -> Z  >>

      Dim i As Integer
      Dim b As Integer

      ' The table is indexed by character code. Codes without an entry, such as lowercase letters,
      ' add no bars, only a separator. Asc values above 255 fall outside the table.
      Dim aBarR(255) As String
      aBarR(48) = "TTFF"       ' #48 NUMERIC 0
      aBarR(49) = "TDAF"         ' #49 NUMERIC 1
      aBarR(50) = "TDFA"         ' #50 NUMERIC 2
      aBarR(51) = "DTAF"          ' #51 NUMERIC 3
      aBarR(52) = "DTFA"          ' #52 NUMERIC 4
      aBarR(53) = "DDAA"          ' #53 NUMERIC 5
      aBarR(54) = "TADF"          ' #54 NUMERIC 6
      aBarR(55) = "TFTF"          ' #55 NUMERIC 7
      aBarR(56) = "TFDA"          ' #56 NUMERIC 8
      aBarR(57) = "DATF"          ' #57 NUMERIC 9
      aBarR(65) = "DADA"          ' #65 (A)
      aBarR(66) = "DFTA"          ' #66 (B)
      aBarR(67) = "TAFD"          ' #67 (C)
      aBarR(68) = "TFAD"          ' #68 (D)
      aBarR(69) = "TFFT"          ' #69 (E)
      aBarR(70) = "DAAD"
      aBarR(71) = "DAFT"
      aBarR(72) = "DFAT"
      aBarR(73) = "ATDF"
      aBarR(74) = "ADTF"
      aBarR(75) = "ADDA"
      aBarR(76) = "FTTF"
      aBarR(77) = "FTDA"
      aBarR(78) = "FDTA"
      aBarR(79) = "ATFD"
      aBarR(80) = "ADAD"
      aBarR(81) = "ADFT"
      aBarR(82) = "FTAD"
      aBarR(83) = "FTFT"
      aBarR(84) = "FDAT"
      aBarR(85) = "AADD"
      aBarR(86) = "AFTD"
      aBarR(87) = "AFDT"
      aBarR(88) = "FATD"
      aBarR(89) = "FADT"
      aBarR(90) = "FFTT"

      ' --- GET THE STREAM OF 'BARS' to be printed ---

      Dim barLoop As Integer
      Dim barlst As String
      barlst = ""
      Dim charCode As Integer
      charCode = 0

      Dim barTotalCount As Integer
      barTotalCount = bdaBCdata.Length

      For barLoop = 1 To barTotalCount
         charCode = Asc(Mid$(bdaBCdata, barLoop, 1))   ' character code used as table index
         barlst = barlst + aBarR(charCode) + " "
      Next

      ' Empty input leaves barlst empty.
      barlst = Trim(barlst)

      ' -----------------------------------------------------------------------------------------------------------------------------------------
      ' <<         RM4SCC = DATABAR (symbol) + CHECK CHARACTER (symbol) >>

      ' << encode the CHECK CHARACTER with the appropriate  RM4SCC bars >>
      Dim code As String
      ' -----------------------------------------------------------------------------------------------------------------------------------------
      If bddModifier <> 1 Then       ' for non-'D' modifications, the 'A' (starting position) and 'F' (ending position) bars are included during BARWIDTH_DRIVER_TYPE encoding
         ' -----------------------------------------------------------------------------------------------------------------------------------------
      End If

      If bddModifier <> 1 Then       ' for non-'D' modifications, the 'A' (starting position) and 'F' (ending position) bars are included during BARWIDTH_DRIVER_TYPE encoding

         ' The check character is derived from the bar string built above, not from bdaBCdata.
         code = AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar(barlst) ' already fit inside 3 digits

         ' Only the first character of the returned code is looked up.
         charCode = Asc(Mid$(code, 1, 1))
         ' The trailing space keeps the check bars apart from the stop bar added next.
         barlst = barlst + " " + aBarR(charCode) + " "

         ' Start and stop are single bars, not 4-bar characters, so 10 data characters give 10 × 4
         ' + 4 + 2 = 46 bars.
         barlst = "A " + barlst + "F"

      End If

      barlst = Trim(barlst)

      ' ---------------------------------------------------------------------------------------------------------------------------

      Dim startX As Double
      Dim startActX As Double
      Dim startY As Double

      Dim nextBar As Boolean

      startX = 0.0
      startActX = bddXpos
      startY = bddYpos

      nextBar = True

      Dim barInx As Integer
      ' Only bar letters move X, by barSpace each, so the width is the bar count × barSpace: 46 ×
      ' 11 = 506 px.
      For barInx = 1 To barlst.Length

         ' With a height of 57, A covers rows 0 to 38, D rows 19 to 57, T rows 19 to 38 and F rows
         ' 0 to 57, measured from bddYpos.
         Select Case Mid$(barlst, barInx, 1)

            Case " "       'spacing
               ' Separators draw nothing but this mark, which reaches 30 px beyond the top and the
               ' bottom.
               If showDebugMarks Then
                  hDC_DrawRect(barcodeDC, CInt(startActX), CInt(startY) - 30, CInt(startActX + 2) - 1, CInt(startY + barProperH) + 30, RGB(255, 0, 0), False)
               End If

               ' ------------------------------------------------------------------------------------------------------------------------------
            Case "A"       ' ascender: from top, 2/3 of the height
               ' ------------------------------------------------------------------------------------------------------------------------------
               ' ---------------------------------------------------------- '<<==  C O L O R  ==>>'
               hDC_DrawRect(barcodeDC, CInt(startActX), CInt(startY), CInt(startActX + barProperW) - 1, CInt(startY + barProperH * 2 / 3), bddColor, False)

               startActX = startActX + barSpace

               ' ------------------------------------------------------------------------------------------------------------------------------

            Case "D"       ' descender: from 1/3 of the height down to the bottom
               ' ------------------------------------------------------------------------------------------------------------------------------
               ' ---------------------------------------------------------- '<<==  C O L O R  ==>>'
               hDC_DrawRect(barcodeDC, CInt(startActX), CInt(startY + barProperH * 1 / 3), CInt(startActX + barProperW) - 1, CInt(startY + barProperH), bddColor, False)

               startActX = startActX + barSpace

               ' ------------------------------------------------------------------------------------------------------------------------------

            Case "T"       ' tracker: middle third only
               ' ------------------------------------------------------------------------------------------------------------------------------
               ' ---------------------------------------------------------- '<<==  C O L O R  ==>>'
               hDC_DrawRect(barcodeDC, CInt(startActX), CInt(startY + barProperH * 1 / 3), CInt(startActX + barProperW) - 1, CInt(startY + barProperH * 2 / 3), bddColor, False)

               startActX = startActX + barSpace

               ' ------------------------------------------------------------------------------------------------------------------------------

            Case "F"       ' full bar: whole height
               ' ------------------------------------------------------------------------------------------------------------------------------
               ' ---------------------------------------------------------- '<<==  C O L O R  ==>>'
               hDC_DrawRect(barcodeDC, CInt(startActX), CInt(startY), CInt(startActX + barProperW) - 1, CInt(startY + barProperH), bddColor, False)

               startActX = startActX + barSpace

               ' ------------------------------------------------------------------------------------------------------------------------------

         End Select

      Next

      ' ---------------------------------------------------------------------------------------------------------------------------
      retWidth = startActX - bddXpos

      ' retHeight is the full bar height. retWidth above includes the gap after the last bar.
      retHeight = barProperH
      ' ---------------------------------------------------------------------------------------------------------------------------

   End Sub


   '*****************************************************************************

   ' <<<<<<<<<<<<<<<<<<  ONE-CODE IMB  >>>>>>>>>>>>>>>>>>
   ' --------------------------------------------------------

   ' *** **** ***  OneCode IMB START  *** **** ***************************************************************************

   ' Check-bits are stored as a 11-bit value in CRC, bit order left to right (CRC.bit0 to CRC.bit10) lowest significance within upper 8 bits.

   Private Function AFP2DC_DrawBBC_OneCodeIMB_GetCRC(ByVal binDataStrBits As String) As Integer

      ' // initial CRC value and generator polynomial for 11 check bits
      Dim CRC_POLY As UInt16 = 3893 '% // 0x0F35
      Dim CRC_0 As UInt16 = 2047 '     // 0x07FF
      Dim tmp As UInt16 = 0
      Dim Khk As Integer = 0
      Dim Vvod_crc As Integer = 0

      Dim strLenBin As Int32 = Len(binDataStrBits)
      Dim strLenNextBin As Int32
      Dim hexCRC As String

      ' // first byte: only its lower 6 bits are used
      Dim BinSubStr As String
      BinSubStr = Mid(binDataStrBits, 1, 8)
      tmp = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(BinSubStr)

      ' Shifting by 5 puts bit 5 of the first byte on bit 10 (&H400). The 6 steps below then feed
      ' bits 5 to 0, so the top two of the 104 bits never enter the CRC, which leaves 102 data
      ' bits in all.
      tmp = tmp << 5

      binDataStrBits = Mid(binDataStrBits, 8 + 1)
      strLenNextBin = Len(binDataStrBits)
      Vvod_crc = 2
      Do While Vvod_crc <= 7
         If (((CRC_0 Xor tmp) And &H400) <> 0) Then
            CRC_0 = (CRC_0 << 1) Xor CRC_POLY
         Else
            CRC_0 = CRC_0 << 1
         End If
         ' This keeps the register at 11 bits. Shifts on UInt16 drop overflowing bits instead of
         ' throwing, so the high bits of tmp fall off.
         CRC_0 = CRC_0 And 2047&
         tmp = tmp << 1

         Vvod_crc += 1
      Loop

      ' // remaining 12 bytes
      For Khk = 1 To 12
         BinSubStr = Mid(binDataStrBits, 1, 8)
         tmp = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(BinSubStr)
         ' Shifting by 3 lines bit 7 of each later byte up with bit 10, so all 8 bits are fed from
         ' high to low.
         tmp <<= 3
         binDataStrBits = Mid(binDataStrBits, 8 + 1)

         For Vvod_crc = 0 To 7
            If (((CRC_0 Xor tmp) And &H400) <> 0) Then
               CRC_0 = (CRC_0 << 1) Xor CRC_POLY
            Else
               CRC_0 = CRC_0 << 1
            End If
            CRC_0 = CRC_0 And 2047&
            tmp = tmp << 1
         Next
      Next

      hexCRC = Hex(CRC_0)
      Return CRC_0

   End Function

   ' "cls_OneCodeIMB_BinStrMult.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_MultiplyInt(ByVal inpStr1 As String, ByVal multVal As Integer) As String
      ' multiplies the binary string inpStr1 by multVal, by repeated addition
      Dim StrResult As String = "00000000"
      ' Multiplies by repeated addition, so the cost grows with multVal. A multVal of 0 or less
      ' returns "00000000".
      Dim i As Integer
      For i = 0 To multVal - 1
         StrResult = AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin(StrResult, inpStr1)
      Next i
      AFP2DC_DrawBBC_OneCodeIMB_BinStr_MultiplyInt = StrResult
   End Function

   ' "cls_OneCodeIMB_BinStrDiv.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(ByVal inpStr1 As String, ByVal divVal As Integer, ByRef retRemainder As Integer) As String
      ' divides the binary string inpStr1 by divVal; returns the quotient bits, the remainder goes to retRemainder
      Dim StrResult As String = "00000000"
      Dim minuend As Integer = 0
      Dim StrTemp As String = "" ' '临时字符串
      Dim flag As Boolean = False
      Dim intOS As String = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(divVal)

      ' 去左边的'0'
      While Left(intOS, 1) = "0"
         intOS = Mid(intOS, 2)
      End While

      ' 去左边的'0'
      While Left(inpStr1, 1) = "0"
         inpStr1 = Mid(inpStr1, 2)
      End While
      ' An all-zero or empty dividend gives the quotient "00000000" and a remainder of 0.
      If inpStr1 = "" Then
         retRemainder = 0
         Return "00000000"
      End If
      Dim crPartStr As String = ""
      Dim prePartLen As Int32 = Len(intOS)
      Dim bddOSLen As Int32 = Len(inpStr1)
      Dim partStr As String = ""
      Dim partVal As Int32 = 0
      Dim nextPosSoFar As Int32 = 1
      Dim divVal_1 As Int32 = divVal

      ' This is long division on bit strings. A prefix of the dividend grows by one bit per step.
      ' Whenever the prefix is at least the divisor, the divisor is subtracted in place and a 1 is
      ' appended to the quotient; otherwise a 0 is appended.
      Do

         partStr = Mid(inpStr1, 1, prePartLen + nextPosSoFar - 1)
         partVal = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(partStr)

         If partVal >= divVal_1 Then
            partStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_SubtractBin(Mid(inpStr1, 1, prePartLen + nextPosSoFar - 1), intOS, False)
            ' SubtractBin pads its result to whole bytes, so Right trims it back to the prefix
            ' length before it overwrites that prefix in inpStr1.
            Mid(inpStr1, 1, prePartLen + nextPosSoFar - 1) = Right(partStr, (prePartLen + nextPosSoFar - 1))
            crPartStr = crPartStr & "1"
         Else
            crPartStr = crPartStr & "0"
         End If
         nextPosSoFar += 1
      Loop Until (nextPosSoFar + prePartLen - 1) > bddOSLen

      ' What is left of inpStr1 is below divVal, so it fits an Integer.
      retRemainder = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(inpStr1)

      ' Return value is StrResult
      StrResult = crPartStr
      ' The quotient has (dividend bits − divisor bits + 1) bits and is not padded to bytes. For
      ' example, 1101 divided by 3 gives 100 with a remainder of 1.
      Return StrResult
   End Function

   ' "cls_OneCodeIMB_BinStrAdd.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin(ByVal inpStr1 As String, ByVal inpStr2 As String) As String
      ' '此程序用于二进制加法运算

      Dim retVal As String = "" '     ' '返回值

      Dim len1 As Integer
      Dim len2 As Integer
      Dim actLen As Integer ' '从str1右边开始通过循环，每个二进制位与str2相加/
      Dim tmpTemp As String
      Dim carry As String '    /程序主要用到了carry进位的变量
      Dim i As Integer
      Dim j As Integer

      ' 取得Str1字符串的长度
      len1 = Len(inpStr1)
      ' // 取得Str2字符串的长度
      len2 = Len(inpStr2)
      '
      ' // 将str1和str2长度扩大成一样的长度
      If (len1 > len2) Then
         ' Operands are left-padded to equal length. The sum is built right to left with a ripple
         ' carry, and any final carry is prepended.
         inpStr2 = New String("0"c, len1 - len2) + inpStr2
      End If
      If (len2 > len1) Then
         inpStr1 = New String("0"c, len2 - len1) + inpStr1
      End If
      ' // 获取Str1字符串的长度
      actLen = Len(inpStr1)
      tmpTemp = ""
      carry = "0"
      ' // 两个数相加的过程
      For i = actLen To 1 Step -1
         Select Case (Val(inpStr1.Chars(i - 1)) + Val(inpStr2.Chars(i - 1)) + CInt(Val(carry)))
            Case 0
               retVal = "0" + retVal
               carry = "0"
            Case 1
               retVal = "1" + retVal
               carry = "0"
            Case 2
               retVal = "0" + retVal
               carry = "1"
            Case 3
               retVal = "1" + retVal
               carry = "1"
         End Select
      Next
      ' // 如果最高进位不为0，即为“1”,则StrResult= carry+strResult
      If carry = "1" Then
         retVal = carry + retVal
      End If
      ' The result is padded on the left to whole bytes, so "11111111" + "1" gives
      ' "0000000100000000".
      If ((retVal.Length Mod 8) <> 0) Then
         retVal = New String("0"c, 8 - (retVal.Length Mod 8)) + retVal
      End If
      AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin = retVal
   End Function

   ' "clsDataMatrix_Galois_ALL.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(ByVal numVal As Byte, ByVal expoVal As Byte, ByVal moduloVal As Integer) As Integer

      ' An exponent of 0 returns 1 without looking at numVal.
      If (expoVal = 0) Then
         AFP2DC_DrawBBC_DataMatrix_Galois_Exponent = 1
         Exit Function
      End If

      Dim Result As Byte
      Dim currentExp As Integer

      Result = numVal
      For currentExp = 2 To expoVal
         Result = AFP2DC_DrawBBC_DataMatrix_Galois_Mult2(Result, numVal, moduloVal)
      Next


      AFP2DC_DrawBBC_DataMatrix_Galois_Exponent = Result
   End Function

   ' "clsDataMatrix_Galois_ALL.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Mult(ByVal numVal As Integer, ByVal multVal As Integer, ByVal moduloVal As Integer) As Integer

      Dim numx As Integer
      Dim intTemp As Int32

      ' Plain integer product reduced modulo moduloVal. A moduloVal of 0 throws
      ' DivideByZeroException.
      intTemp = CInt(numVal) * multVal
      numx = intTemp Mod moduloVal

      AFP2DC_DrawBBC_DataMatrix_Galois_Mult = numx
   End Function

   ' "clsDataMatrix_Galois_ALL.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Mult2(ByVal numValA As Byte, ByVal multValB As Byte, ByVal moduloVal As Integer) As Byte

      ' //Multiply()  Galois Field multiplication of two bytes at a
      ' //time.  This GF is based on reducing polynomials.
      ' // Here we do the multiply in a shift and "add" (xor) method.
      Dim bitNum As Byte
      ' Parameters-> numValA = byte A to multiply; multValB = byte B to multiply
      Dim calcResult As Byte
      Dim xxx As Boolean
      Dim bitCount As Int32

      calcResult = 0
      ' Shift-and-xor multiply: for each set low bit of multValB the current numValA is xored in,
      ' and then numValA is doubled.
      For bitCount = 0 To 7
         If ((multValB And &H1) = &H1) Then
            calcResult = (calcResult Xor numValA)
         End If

         xxx = (numValA And &H80) = &H80
         ' Shifting a Byte drops bit 7, which stands for the x^8 term. When that bit was set, xor
         ' with 27 (&H1B) reduces the product, so &H80 times 2 gives &H1B.
         numValA = numValA << 1

         If (xxx = True) Then
            numValA = numValA Xor 27
         End If
         multValB = multValB >> 1

      Next
      AFP2DC_DrawBBC_DataMatrix_Galois_Mult2 = calcResult

   End Function

   ' "clsDataMatrix_Galois_ALL.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Add(ByVal numVal As Integer, ByVal addVal As Integer) As Integer

      Dim numx As Integer

      ' Addition in GF(2^n) is xor, so subtraction is the same operation.
      numx = numVal Xor addVal

      AFP2DC_DrawBBC_DataMatrix_Galois_Add = numx
   End Function

   ' "cls_OneCodeIMB_BinStrSub.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_SubtractBin(ByVal inpStr1 As String, ByVal inpStr2 As String, ByRef retNegative As Boolean) As String
      ' '此程序用于减法运算
      Dim retVal As String = ""
      Dim len1 As Integer
      Dim len2 As Integer
      Dim actLen As Integer
      Dim tmpTemp As String = ""
      Dim i As Integer
      Dim j As Integer
      Dim bNegative As Boolean = False
      ' 取得Str1字符串的长度
      len1 = Len(inpStr1)
      ' // 取得Str2字符串的长度
      len2 = Len(inpStr2)
      ' // 将str1和str2长度扩大成一样的长度
      If (len1 > len2) Then
         inpStr2 = New String("0"c, len1 - len2) + inpStr2
      End If
      If (len2 > len1) Then
         inpStr1 = New String("0"c, len2 - len1) + inpStr1
      End If
      ' // 获取Str1字符串的长度
      actLen = Len(inpStr1)
      ' // tmpTemp为中间变量，每次运算的结果都存储于此
      tmpTemp = ""
      ' // 两个数相减的过程
      For i = actLen To 1 Step -1
         ' A borrow walks left, turning 0s into 1s until it clears a 1. bNegative is rewritten at
         ' every borrow, so retNegative reflects only the last one: True when that borrow found no
         ' 1.
         Select Case (CInt(Val(Mid(inpStr1, i, 1))) - CInt(Val(Mid(inpStr2, i, 1))))
            Case -1
               tmpTemp = "1" + tmpTemp
               bNegative = True
               For j = i - 1 To 1 Step -1
                  If Mid(inpStr1, j, 1) = "1" Then
                     Mid(inpStr1, j, 1) = "0"
                     bNegative = False
                     Exit For
                  Else
                     Mid(inpStr1, j, 1) = "1"
                  End If
               Next j
            Case 0
               tmpTemp = "0" + tmpTemp
            Case 1
               tmpTemp = "1" + tmpTemp
         End Select
      Next
      ' The result is left-padded to whole bytes, as in AddBin.
      If ((tmpTemp.Length Mod 8) <> 0) Then
         tmpTemp = New String("0"c, 8 - (tmpTemp.Length Mod 8)) + tmpTemp
      End If
      retNegative = bNegative
      AFP2DC_DrawBBC_OneCodeIMB_BinStr_SubtractBin = tmpTemp
   End Function

   ' "cls_OneCodeIMB_BinStrAdd.cls - part of OneCodeIMB levels"
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddInt(ByVal inpStr1 As String, ByVal addInt As Integer) As String
      ' '此程序用于二进制加法运算
      Dim retVal As String = "" '  ' '返回值
      Dim decintString As String
      ' addInt becomes a byte-padded bit string. 0 gives "00000000", so adding zero still returns
      ' a byte-padded copy.
      decintString = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(addInt, False)

      retVal = AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin(inpStr1, decintString)

      AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddInt = retVal
   End Function

   ' "clsCRC_4CRC.cls - part of OneCodeIMB levels"
   ' ASM Function:   public method translateShortIntVal
   Private Function AFP2DC_DrawBBC_OneCodeIMB_ReverseUShort(ByVal inpVal As UInt16) As UInt16

      Dim mirrorIn As UInt16
      Dim mirrorOs As UInt16
      Dim mirrorCircle As Int32
      mirrorOs = 0
      ' Mirrors all 16 bits, so &H0001 becomes &H8000 and &H000B becomes &HD000.
      For mirrorCircle = 0 To (2 * 8) - 1           ' = (2 byteCount * 8 bitCount) - '0'-index
         mirrorOs = mirrorOs << 1                   ' TO ensure that for all 'SHL' case inpVal 'emptySpace' is '0'
         mirrorOs = mirrorOs Or (inpVal And &H1)    ' 0000000000000001 dec=1
         inpVal = inpVal >> 1
      Next

      AFP2DC_DrawBBC_OneCodeIMB_ReverseUShort = mirrorOs
   End Function

   ' "clsConvert_NI2OF5.Coding.cls - part of OneCodeIMB levels", changed to integer, due constant conflicts with 'clsConvert_NI2OF5.Coding.cls'
   ' - sub-function of AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes
   Private Function AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(ByRef retTable() As Int32, ByVal inpN As Int32, ByVal inpTableLength As Int32) As Boolean

      Dim jjIntCount As UInt16
      Dim jjInx As UInt16

      Dim loInx As Int32 = 0 ' index for sequential ascending items
      Dim hiInx As Int32 = inpTableLength - 1 ' index for descending from last to first one, due to 0 index

      ' Walks every 13-bit value from 0 to 8191 and keeps those with exactly inpN bits set.
      For jjIntCount = 0 To ((8 * 1024) - 1)
         Dim nofSoFar As Int32 = 0
         For jjInx = 0 To 12
            ' AFP2DC_BBC_TwoPowersINT entries 0 to 12 are the masks for this count, so they must
            ' be filled before the call.
            If ((jjIntCount And AFP2DC_BBC_TwoPowersINT(jjInx)) <> 0) Then
               nofSoFar = nofSoFar + 1
            End If
         Next
         If (nofSoFar = inpN) Then
            Dim invertInt As Int32
            ' Reversing all 16 bits and dropping the low 3 gives the 13-bit mirror, so 1 becomes
            ' &H1000.
            invertInt = CUShort(AFP2DC_DrawBBC_OneCodeIMB_ReverseUShort(jjIntCount) >> 3)
            ' A value equal to its own mirror is placed from the end of the table backwards. Other
            ' values go in from the front as a (value, mirror) pair, added once, only when the
            ' mirror is the larger.
            If (invertInt = jjIntCount) Then
               retTable(hiInx) = jjIntCount
               hiInx -= 1
            Else
               If (invertInt > jjIntCount) Then
                  retTable(loInx) = jjIntCount
                  loInx += 1
                  retTable(loInx) = invertInt
                  loInx += 1
               End If
            End If
         End If
      Next

      ' Returns True only when front and back meet exactly, meaning every slot was filled. A table
      ' that is too short throws IndexOutOfRangeException before this point.
      If (loInx) <> (hiInx + 1) Then
         Return False
      Else
         Return True
      End If

   End Function

   ' "clsConvert_NI2OF5.Coding.cls - part of OneCodeIMB levels"
   ' - sub-functions of "cir_CodeImb_GetFdat_Codeword2Charcodes"               - function of 'GetFdat()'
   '                                Codeword2Charcodes_buildTable13of5.lowOrder
   '                                Codeword2Charcodes_buildTable13of5.highOrder
   Private Sub AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes(ByRef inpCodeWords() As Integer, ByRef retCharCodes() As UInt16, ByVal inpCRCvalInt As Int32)
      ' 'declare of arrays low and high to save both parts of sorted codewords'
      Dim lowOrder(1286) As Int32
      ' lowOrder(1286) holds 1287 entries, which is the number of 13-bit values with 5 bits set.
      ' highOrder(77) holds 78 entries, the number with 2 bits set.
      Dim highOrder(77) As Int32

      ' fill tables lowOrders and highOrders by calculation CWs
      AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(lowOrder, 5, lowOrder.Length)
      AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(highOrder, 2, highOrder.Length)
      Dim lCharCodesSize As Int32
      lCharCodesSize = inpCodeWords.Length
      ' One char code is made per codeword. Indexes 0 to 9 are written below, so at least 10
      ' codewords are needed.
      ReDim retCharCodes(lCharCodesSize - 1)

      ' fill array CharCodes with char by taking from lowOrders or highOrders
      Dim nCount As Int32
      For nCount = 0 To inpCodeWords.Length - 1
         ' Codewords 0 to 1286 index lowOrder. Codewords from 1287 index highOrder starting at 0,
         ' so a codeword above 1364 falls outside it.
         If (inpCodeWords(nCount) <= 1286) Then
            retCharCodes(nCount) = lowOrder(inpCodeWords(nCount))
         Else
            retCharCodes(nCount) = highOrder(inpCodeWords(nCount) - 1287)
         End If
      Next

      ' << CRC CORRECTION...11 check bits  >>  v1.60.4862
      Dim crcBitString As String
      crcBitString = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(inpCRCvalInt)

      ' CRC is only 11-bit values...
      crcBitString = Right(crcBitString, 11)
      Dim barCodePresentation As String = ""
      If Mid(crcBitString, 2, 1) = "1" Then
         retCharCodes(9) = Not retCharCodes(9)
         ' Not complements all 16 bits and the mask keeps the low 13, so &H001F becomes &H1FE0.
         retCharCodes(9) = retCharCodes(9) And 8191                                                      'reverse bit 2 to 13 in char codes
      End If

      If Mid(crcBitString, 3, 1) = "1" Then
         retCharCodes(8) = Not retCharCodes(8)                                                          ' reverse bit 3 to 12 in char codes
         retCharCodes(8) = retCharCodes(8) And 8191
      End If

      If Mid(crcBitString, 4, 1) = "1" Then
         retCharCodes(7) = Not retCharCodes(7)                                                         'reverse bit 4 to 11 in char codes
         retCharCodes(7) = retCharCodes(7) And 8191
      End If

      If Mid(crcBitString, 5, 1) = "1" Then
         retCharCodes(6) = Not retCharCodes(6) ''reverse bit 5 to 10 in char codes
         retCharCodes(6) = retCharCodes(6) And 8191
      End If

      If Mid(crcBitString, 6, 1) = "1" Then
         retCharCodes(5) = Not retCharCodes(5)                                                         'reverse bit 6 to 9 in char codes
         retCharCodes(5) = retCharCodes(5) And 8191
      End If

      If Mid(crcBitString, 7, 1) = "1" Then
         retCharCodes(4) = Not retCharCodes(4)                                                         'reverse bit 7 to 8 in char codes
         retCharCodes(4) = retCharCodes(4) And 8191
      End If

      If Mid(crcBitString, 8, 1) = "1" Then
         retCharCodes(3) = Not retCharCodes(3)                                                         'reverse bit 8 to 7 in char codes
         retCharCodes(3) = retCharCodes(3) And 8191
      End If

      If Mid(crcBitString, 9, 1) = "1" Then
         retCharCodes(2) = Not retCharCodes(2)                                                         'reverse bit 9 to 6 in char codes
         retCharCodes(2) = retCharCodes(2) And 8191
      End If

      If Mid(crcBitString, 10, 1) = "1" Then
         retCharCodes(1) = Not retCharCodes(1)                             'reverse bit 10 to 5 in char codes
         retCharCodes(1) = retCharCodes(1) And 8191
      End If

      If Mid(crcBitString, 11, 1) = "1" Then
         retCharCodes(0) = Not retCharCodes(0)
         retCharCodes(0) = retCharCodes(0) And 8191
      End If

   End Sub

   ' "clsConvert_NI2OF5.Coding.cls - part of OneCodeIMB levels"
   ' - sub-functions of "cir_CodeImb_GetFdat_Charcodes2Descenders"                    - function of 'GetFdat()'
   Private Sub AFP2DC_DrawBBC_OneCodeIMB_BitsToCodeWords(ByVal binDataStrBits As String, ByRef retCodeWords() As Int32, ByVal inpCRCvalInt As Int32)

      ReDim retCodeWords(9)
      Dim HorBi As String = ""
      Dim reminder As Int32 = 0
      ' This is a mixed-radix split of the 104-bit value. The lowest digit is base 636 and the
      ' next eight are base 1365. The quotient left at the end becomes codeword 0 and must fit an
      ' Integer.
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 636, reminder)
      retCodeWords(9) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(8) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(7) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(6) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(5) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(4) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(3) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(2) = reminder
      binDataStrBits = HorBi
      HorBi = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, reminder)
      retCodeWords(1) = reminder
      binDataStrBits = HorBi
      retCodeWords(0) = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(binDataStrBits)

      ' Doubling makes codeword 9 even, in the range 0 to 1270.
      retCodeWords(9) *= 2

      ' << CRC CORRECTION...11 check bits  >>  v1.60.4862
      Dim crcBitString As String
      crcBitString = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(inpCRCvalInt)

      ' CRC is only 11-bit values...
      crcBitString = Right(crcBitString, 11)
      ' Only the top one of the 11 check bits is used here, and it adds 659 to codeword 0. The
      ' other ten flip char codes in CodeWordsToCharCodes.
      If Left(crcBitString, 1) = "1" Then
         retCodeWords(0) = retCodeWords(0) + 659 ' ' // CW [ 0 ] = CW [ 0 ] + 659
      End If

   End Sub

   Public Function AFP2DC_DrawBBC_OneCodeIMB_GetFDAT(ByVal bdaBCdata As String) As String

      ' Input bdaBCdata (inputBarcodeData): 20-digit Tracking, followed by the routing code (none, zip, zip+4 or zip+4+2) - all numeric

      Dim count101 As Integer = 0
      ' Input shorter than 20 characters gives a negative length here.
      Dim lenZIPplus4 As Integer = Len(bdaBCdata) - 20 '190826: fixing for string shorter than length 20
      Dim val4Digit As Long
      Dim sOneZIPplus4 As String

      sOneZIPplus4 = Mid(bdaBCdata, 20 + 1)           ' routing code after the 20 tracking digits

      ' Each routing length gets its own offset so the ranges don't overlap. "12345" gives 12346,
      ' a 9-digit code adds 100001 and an 11-digit code adds 1000100001. Any other length counts
      ' as no routing code.
      If (lenZIPplus4 = 0) Then
         val4Digit = 0
      ElseIf (lenZIPplus4 = 5) Then
         val4Digit = CLng(Val(sOneZIPplus4)) + 1
      ElseIf (lenZIPplus4 = 9) Then
         val4Digit = CLng(Val(sOneZIPplus4)) + 100000 + 1
      ElseIf (lenZIPplus4 = 11) Then
         val4Digit = CLng(Val(sOneZIPplus4)) + 1000000000 + 100000 + 1
      End If


      Dim asrInteger As Decimal
      Dim asrIntegerBin As String = ""

      ' The first tracking digit takes radix 10 and the second takes radix 5, so the second digit
      ' is expected to be 0 to 4. With no routing code and digits "01" the value is (0 × 10 + 0) ×
      ' 5 + 1 = 1.
      asrInteger = CDec(val4Digit)
      asrInteger = asrInteger * 10
      asrInteger = asrInteger + CDec(Val(Mid(bdaBCdata, 1, 1)))
      asrInteger = asrInteger * 5
      asrInteger = asrInteger + CDec(Val(Mid(bdaBCdata, 2, 1)))

      ' From here on the value is kept as a bit string, because the 18 remaining digits push it
      ' past the range of Long.
      asrIntegerBin = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_LONG(CType(asrInteger, Long))

      Dim asrLen As Int32 = Len(asrIntegerBin)
      Dim asrIntString As String = asrInteger

      count101 = 3

      ' Digits 3 to 20 are folded in as value × 10 + digit. A missing digit reads as 0 through
      ' Val("").
      Do
         asrIntString &= Mid(bdaBCdata, count101, 1)

         asrIntegerBin = AFP2DC_DrawBBC_OneCodeIMB_BinStr_MultiplyInt(asrIntegerBin, 10)
         asrLen = Len(asrIntegerBin)
         asrIntegerBin = AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddInt(asrIntegerBin, CInt(Val(Mid(bdaBCdata, count101, 1))))
         asrLen = Len(asrIntegerBin)

         count101 += 1
      Loop Until count101 > 20

      ' GetCRC reads exactly 13 bytes, so the value is left-padded to 104 bits.
      If Len(asrIntegerBin) <> 104 Then
         asrIntegerBin = New String("0"c, 104 - Len(asrIntegerBin)) + asrIntegerBin
      End If

      Dim bcCRCVal As Int32 = 0
      ' The CRC is taken over the whole value before it is split, and it then feeds both the
      ' codeword step and the char code step.
      bcCRCVal = AFP2DC_DrawBBC_OneCodeIMB_GetCRC(asrIntegerBin)

      Dim cwStream(9) As Int32
      AFP2DC_DrawBBC_OneCodeIMB_BitsToCodeWords(asrIntegerBin, cwStream, bcCRCVal)

      Dim charCodesStream(9) As UInt16
      AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes(cwStream, charCodesStream, bcCRCVal)

      Dim barCodeFDATPresentation As String = ""
      barCodeFDATPresentation = AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs(charCodesStream)

      Return barCodeFDATPresentation

   End Function

   ' *** **** ***  OneCodeIMB END   *** **** ***************************************************************************

   ' "clsConv_Dec2Bin.cls"
   ' *** **** ***  clsConv_Dec2Bin START   *** **** ***
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(ByRef sBin As String, Optional ReverseBits As Boolean = False) As Integer
      Dim ShiftItem As Int32 = 0
      If Not ReverseBits Then
         ' A 32-digit string with the top bit set comes back negative, and more significant digits
         ' throw OverflowException. With ReverseBits the string is read right to left, so "011"
         ' gives 6.
         ShiftItem = Convert.ToInt32(sBin, 2)
      Else
         ShiftItem = Convert.ToInt32(StrReverse(sBin), 2)
         ' v1.1.3 : reinterpreted via Convert.ToInt32() function
      End If

      Return (ShiftItem)
   End Function

   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(ByVal lDec As Integer, Optional ReverseBits As Boolean = False) As String
      ' Returns the bits left-padded to whole bytes: 5 gives "00000101" and 300 gives
      ' "0000000100101100". Only when the length is already a multiple of 8 does the code reach
      ' the loop below, which rebuilds the same bits, or writes them low bit first when
      ' ReverseBits is set.
      Dim sBin As String = Convert.ToString(lDec, 2)
      Dim carIdx As Int32 = sBin.Length Mod 8
      Dim countDelta As Int32 = 0

      If carIdx <> 0 Then
         countDelta = 8 - carIdx
         sBin = New String("0"c, countDelta) + sBin
         Return sBin
      End If
      Dim oStr As String = ""
      Dim intTemp As Integer
      Dim count As Byte = 0

      If Not ReverseBits Then
         Do
            intTemp = 2 ^ count
            If (lDec And intTemp) = intTemp Then
               lDec = lDec - intTemp
               oStr = "1" + oStr
            Else
               oStr = "0" + oStr
            End If
            count += 1
         Loop Until lDec = 0
         carIdx = count Mod 8
         If carIdx <> 0 Then
            oStr = New String("0"c, 8 - carIdx) + oStr
         End If
      Else
         Do
            intTemp = 2 ^ count
            If (lDec And intTemp) = intTemp Then
               lDec = lDec - intTemp
               oStr = oStr + "1"
            Else
               oStr = oStr + "0"
            End If
            count += 1
         Loop Until lDec = 0
         carIdx = count Mod 8
         If carIdx <> 0 Then
            oStr = oStr + New String("0"c, 8 - carIdx)
         End If
      End If
      Return oStr
   End Function

   ''' <summary>
   ''' Follows the same rules as Dec2Bin_INT, for a Long.
   ''' </summary>
   Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_LONG(ByVal lDec As Long, Optional ReverseBits As Boolean = False) As String
      Dim sBin As String = Convert.ToString(lDec, 2)
      Dim carIdx As Int32 = sBin.Length Mod 8
      Dim countDelta As Int32 = 0

      If carIdx <> 0 Then
         countDelta = 8 - carIdx
         sBin = New String("0"c, countDelta) + sBin
         Return sBin
      End If
      Dim oStr As String = ""
      Dim intTemp As Long
      Dim count As Byte = 0

      If Not ReverseBits Then
         Do
            intTemp = 2 ^ count
            If (lDec And intTemp) = intTemp Then
               lDec = lDec - intTemp
               oStr = "1" + oStr
            Else
               oStr = "0" + oStr
            End If
            count += 1
         Loop Until lDec = 0
         carIdx = count Mod 8
         If carIdx <> 0 Then
            oStr = New String("0"c, 8 - carIdx) + oStr
         End If
      Else
         Do
            intTemp = 2 ^ count
            If (lDec And intTemp) = intTemp Then
               lDec = lDec - intTemp
               oStr = oStr + "1"
            Else
               oStr = oStr + "0"
            End If
            count += 1
         Loop Until lDec = 0
         carIdx = count Mod 8
         If carIdx <> 0 Then
            oStr = oStr + New String("0"c, 8 - carIdx)
         End If
      End If
      Return oStr
   End Function

   ' *** **** ***  clsConv_Dec2Bin END   *** **** ***


End Class
