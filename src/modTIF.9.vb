Imports System.Drawing.Imaging
Imports System.Text

Partial Module modTIF

#Region "CCITT conversion to raster bytes"

    ' ----- MH (Modified Huffman)
    '
    '
    ' ----- MMR (Modified Modified Read)

    Private Sub CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow_INT( _
            ByVal currRowBits As System.Collections.BitArray, _
            ByVal prevRowBits As System.Collections.BitArray, _
            ByVal imgWidth As Integer, _
            ByRef retRowBitsG4 As System.Collections.BitArray, _
            ByRef retNumG4bits As Integer, _
            ByVal isFirstRow As Boolean)

        ' Sized to the row width in bits. BitArray_SetBitsByString lengthens it when a code runs
        ' past the end.
        retRowBitsG4 = New System.Collections.BitArray(currRowBits.Length)
        Dim g4bufPos As Integer = 0


        '# DRAFT CODE - Doesn't work for images with more than a few hundred pixels.

        ' ===============================================================================
        ' ----- Resources:

        '    Tutorials!
        '   http://www.fileformat.info/format/tiff/corion-article02.htm
        '   https://www.itu.int/rec/dologin_pub.asp?lang=e&id=T-REC-T.6-198811-S!!PDF-E&type=item
        '   http://www.dataclinic.co.uk/facsimile-compression.htm


        Dim bgRunning = False   '# False = white, True = black
        Dim decodedWP As String = ""
        If isFirstRow Then
            ' prevRowBits is the caller's object, so this also resizes and clears the caller's
            ' reference row.
            prevRowBits.Length = imgWidth
            prevRowBits.SetAll(False)
        End If

        If currRowBits.Length <> imgWidth _
            OrElse prevRowBits.Length <> imgWidth Then
            imgWidth = imgWidth
        End If

        Dim ai As Integer = -1  '# a0 in spec, the last pixel position where a run-length began.
        Dim b1 As Integer = -1  '# Same named var in spec. First changing position after ai.
        Dim b1x As Integer = -1
        Dim b2 As Integer = -1  '# Same named var in spec. First changing position after b1.
        Dim b2x As Integer = -1
        Dim retHuffmanCode As String = ""
        Dim runLengthA0a1 As Integer = 0
        Dim runLengthA1a2 As Integer = 0
        Dim bgCheckBgPosition As Boolean = True   '# This looks to see if the run-type begins at the current bit-location (base 0) or the next.

        ' ----- Start by converting the BitArrays to byte-arrays, to speed things up.
        Dim prevRowBitsLCBytes(0 To (prevRowBits.Length + 7) \ 8) As Integer
        ' BitArray.CopyTo into Integer packs 32 bits per element. (Length + 7) \ 8 + 1 elements is
        ' more than needed. Example: 100 pixels gives 14 elements where 4 hold the bits.
        prevRowBits.CopyTo(prevRowBitsLCBytes, 0)
        Dim currRowBitsLCBytes(0 To (currRowBits.Length + 7) \ 8) As Integer
        currRowBits.CopyTo(currRowBitsLCBytes, 0)

        ' ----- Main loop
        Do
            If ai = -1 Then
                ' ----- 0th element is white
                If prevRowBits(0) = False Then
                End If
            End If

            Dim isPassMode As Boolean
            Dim isVertMode As Boolean
            Do
                ' ----- Gets position of the next "white-to-black" change, previously white area
                b1 = modFileAPI.BitArray_Instr_INT(ai + 1, currRowBits, currRowBitsLCBytes, Not bgRunning, bgCheckBgPosition)
                ' With no further change, the coding line is treated as changing at imgWidth, just
                ' past the last pixel.
                If b1 = -1 Then
                    ' ----- No more invert from white-to-black. This occurs if it's all black to EOR
                    b1 = imgWidth
                    b1x = imgWidth + 1
                End If

                ' ----- Get next "white-to-black" change from the prevRow (used as ref)
                b2 = modFileAPI.BitArray_Instr_INT(ai + 1, prevRowBits, prevRowBitsLCBytes, Not bgRunning, bgCheckBgPosition)

                '# Get next "white-to-black" change after the prevRow change.
                b2x = modFileAPI.BitArray_Instr_INT(b2 + 1, prevRowBits, prevRowBitsLCBytes, bgRunning, bgCheckBgPosition)
                ' b2x was searched from b2 + 1 before this check, so for b2 = -1 the search
                ' started at 0. That result is replaced here.
                If b2 = -1 Then
                    ' ----- No more invert from white-to-black. This occurs if it's all black to EOR
                    b2 = imgWidth
                    b2x = imgWidth + 1
                End If
                If b2x = -1 Then    '# In case there is no next white-to-black change after the prevRow
                    b2x = imgWidth
                End If

                ' ----- Next, determine whether or not to process this run-length.
                '# Conditions for processing in "pass" mode. (0,0,1,0)
                isPassMode = False
                isVertMode = False
                ' Pass mode applies when the reference line's run ends before the coding line's
                ' next change. b2x is the second reference change and b1 is the next coding
                ' change.
                If b2x < b1 Then
                    isPassMode = True
                Else
                    '# Conditions for processing in "vertical" mode. (0,0,0,1)
                    If Math.Abs(b1 - b2) <= 3 Then     '# Include b1=b2
                        isVertMode = True
                    Else
                        '# Default (0,0,0,0) to Horizontal mode.
                    End If
                End If


                If isPassMode Then
                    modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_Pass, g4bufPos)
                    g4bufPos += Len(CCITT_Group4code_Pass)
                    ' Pass mode moves a0 to the end of the reference run without flipping the
                    ' color, then searches again.
                    ai = b2x
                    If ai >= imgWidth Then
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            ' The inner loop leaves with isPassMode True only when a0 reached the row end.
            If isPassMode Then
                Exit Do
            End If

            If isVertMode Then
                Select Case b1 - b2
                    Case -3
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VL3, g4bufPos)
                        g4bufPos += Len(CCITT_Group4code_VL3)
                    Case -2
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VL2, g4bufPos)
                        g4bufPos += Len(CCITT_Group4code_VL2)
                    Case -1
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VL1, g4bufPos)
                        g4bufPos += Len(CCITT_Group4code_VL1)
                    Case 0
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, "1", g4bufPos)
                        g4bufPos += Len("1")
                    Case 1
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VR1, g4bufPos)
                        g4bufPos += Len(CCITT_Group4code_VR1)
                    Case 2
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VR2, g4bufPos)
                        g4bufPos += Len(CCITT_Group4code_VR2)
                    Case 3
                        modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_VR3, g4bufPos)
                        g4bufPos += Len(CCITT_Group4code_VR3)
                End Select
                ' Vertical mode flips the color and moves a0 to a1.
                bgRunning = Not bgRunning
                ai = b1

            Else    '# isHorizMode
                ' ----- Sum and write out Black/White run lengths
                ' Make code to write Black/White run-lengths, beginning with ai
                runLengthA0a1 = b1 - ai
                ' At row start a0 is the imaginary position -1, so b1 - a0 counts one extra pixel.
                ' Example: b1 5 gives 6, which is corrected to 5 pixels.
                If ai = -1 Then
                    runLengthA0a1 -= 1
                End If
                ' a2 is the next change back to the run's color after a1. With none, the second
                ' run ends at the row edge. Example: b1 5 and b1x 12 give 7.
                b1x = modFileAPI.BitArray_Instr_INT(b1 + 1, currRowBits, currRowBitsLCBytes, bgRunning, bgCheckBgPosition)
                If b1x = -1 Then
                    b1x = imgWidth
                End If
                runLengthA1a2 = b1x - b1
                modFileAPI.BitArray_SetBitsByString(retRowBitsG4, CCITT_Group4code_Horz, g4bufPos)
                g4bufPos += Len(CCITT_Group4code_Horz)

                ' The run-length code is dependent on whether it's from a Black/White run.
                retHuffmanCode = CCITT_GetHuffmanRunLengthCode(runLengthA0a1, bgRunning, "")
                modFileAPI.BitArray_SetBitsByString(retRowBitsG4, retHuffmanCode, g4bufPos)
                g4bufPos += Len(retHuffmanCode)

                ' The color is flipped for the second run and back again below, so horizontal mode
                ' ends on the color it started with, with a0 moved to a2.
                bgRunning = Not bgRunning
                retHuffmanCode = CCITT_GetHuffmanRunLengthCode(runLengthA1a2, bgRunning, "")
                modFileAPI.BitArray_SetBitsByString(retRowBitsG4, retHuffmanCode, g4bufPos)
                g4bufPos += Len(retHuffmanCode)
                bgRunning = Not bgRunning

                ' ----- Loop back to top.
                ai = b1x
            End If

            If ai >= imgWidth Then
                Exit Do
            End If

            If b1 >= imgWidth Then
            End If
        Loop


        ' This is the count of bits written. The buffer may be longer.
        retNumG4bits = g4bufPos

    End Sub


    Private Sub CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow_INT_Newer( _
            ByVal currRowBits As System.Collections.BitArray, _
            ByVal prevRowBits As System.Collections.BitArray, _
            ByVal imgWidth As Integer, _
            ByRef retRowBitsG4 As System.Collections.BitArray, _
            ByRef retNumG4bits As Integer, _
            ByVal isFirstRow As Boolean)

        ' Starts at twice the row width and grows inside the loop as needed.
        retRowBitsG4 = New System.Collections.BitArray(currRowBits.Length * 2)
        Dim g4bufPos As Integer = 0


        '# DRAFT CODE - Doesn't work for images with more than a few hundred pixels.

        ' ===============================================================================
        ' ----- Resources:

        '    Tutorials!
        '   http://www.fileformat.info/format/tiff/corion-article02.htm
        '   https://www.itu.int/rec/dologin_pub.asp?lang=e&id=T-REC-T.6-198811-S!!PDF-E&type=item
        '   http://www.dataclinic.co.uk/facsimile-compression.htm


        Dim bgRunning = False   '# False = white, True = black
        Dim decodedWP As String = ""
        If isFirstRow Then
            prevRowBits.Length = imgWidth
            prevRowBits.SetAll(False)
        End If

        If currRowBits.Length <> imgWidth _
            OrElse prevRowBits.Length <> imgWidth Then
            imgWidth = imgWidth
        End If

        Dim ai As Integer = -1  '# a0 in spec, the last pixel position where a run-length began.
        Dim b1 As Integer = -1  '# Same named var in spec. First changing position after ai.
        Dim b1x As Integer = -1
        Dim b2 As Integer = -1  '# Same named var in spec. First changing position after b1.
        Dim b2x As Integer = -1
        Dim retHuffmanCode As String = ""
        Dim retHuffmanCodeBits As System.Collections.BitArray = Nothing
        Dim runLengthA0a1 As Integer = 0
        Dim runLengthA1a2 As Integer = 0
        Dim bgCheckBgPosition As Boolean = True   '# This looks to see if the run-type begins at the current bit-location (base 0) or the next.

        ' ----- Start by converting the BitArrays to byte-arrays, to speed things up.
        Dim prevRowBitsLCBytes(0 To (prevRowBits.Length + 7) \ 8) As Integer
        prevRowBits.CopyTo(prevRowBitsLCBytes, 0)
        Dim currRowBitsLCBytes(0 To (currRowBits.Length + 7) \ 8) As Integer
        currRowBits.CopyTo(currRowBitsLCBytes, 0)

        ' ----- Main loop
        Do
            If ai = -1 Then
                ' ----- 0th element is white
                If prevRowBits(0) = False Then
                End If
            End If

            Dim isPassMode As Boolean
            Dim isVertMode As Boolean
            Do
                ' Keeps 200 bits of headroom before each pass. When short, the length becomes
                ' twice pos + 200. Example: pos 1000 in 1100 bits grows to 2400. The horizontal
                ' code and both run-length codes written after the loop must fit in that headroom.
                If retRowBitsG4.Length < g4bufPos + 200 Then
                    retRowBitsG4.Length = (g4bufPos + 200) * 2
                End If
                ' ----- Gets position of the next "white-to-black" change, previously white area
                b1 = modFileAPI.BitArray_Instr_INT(ai + 1, currRowBits, currRowBitsLCBytes, Not bgRunning, bgCheckBgPosition)
                If b1 = -1 Then
                    ' ----- No more invert from white-to-black. This occurs if it's all black to EOR
                    b1 = imgWidth
                    b1x = imgWidth + 1
                End If

                ' ----- Get next "white-to-black" change from the prevRow (used as ref)
                b2 = modFileAPI.BitArray_Instr_INT(ai + 1, prevRowBits, prevRowBitsLCBytes, Not bgRunning, bgCheckBgPosition)

                '# Get next "white-to-black" change after the prevRow change.
                b2x = modFileAPI.BitArray_Instr_INT(b2 + 1, prevRowBits, prevRowBitsLCBytes, bgRunning, bgCheckBgPosition)
                If b2 = -1 Then
                    ' ----- No more invert from white-to-black. This occurs if it's all black to EOR
                    b2 = imgWidth
                    b2x = imgWidth + 1
                End If
                If b2x = -1 Then    '# In case there is no next white-to-black change after the prevRow
                    b2x = imgWidth
                End If

                ' ----- Next, determine whether or not to process this run-length.
                '# Conditions for processing in "pass" mode. (0,0,1,0)
                isPassMode = False
                isVertMode = False
                If b2x < b1 Then
                    isPassMode = True
                Else
                    '# Conditions for processing in "vertical" mode. (0,0,0,1)
                    If Math.Abs(b1 - b2) <= 3 Then     '# Include b1=b2
                        isVertMode = True
                    Else
                        '# Default (0,0,0,0) to Horizontal mode.
                    End If
                End If


                If isPassMode Then
                    modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_Pass, g4bufPos, -1)
                    g4bufPos += CCITT_Group4CodeBits_Pass.Length
                    ai = b2x
                    If ai >= imgWidth Then
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            If isPassMode Then
                Exit Do
            End If

            If isVertMode Then
                Select Case b1 - b2
                    Case -3
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_VL3, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_VL3.Length
                    Case -2
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_VL2, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_VL2.Length
                    Case -1
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_VL1, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_VL1.Length
                    Case 0
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_V0, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_V0.Length
                    Case 1
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_VR1, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_VR1.Length
                    Case 2
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_VR2, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_VR2.Length
                    Case 3
                        modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_VR3, g4bufPos, -1)
                        g4bufPos += CCITT_Group4CodeBits_VR3.Length
                End Select
                bgRunning = Not bgRunning
                ai = b1

            Else    '# isHorizMode
                ' ----- Sum and write out Black/White run lengths
                ' Make code to write Black/White run-lengths, beginning with ai
                runLengthA0a1 = b1 - ai
                If ai = -1 Then
                    runLengthA0a1 -= 1
                End If
                b1x = modFileAPI.BitArray_Instr_INT(b1 + 1, currRowBits, currRowBitsLCBytes, bgRunning, bgCheckBgPosition)
                If b1x = -1 Then
                    b1x = imgWidth
                End If
                runLengthA1a2 = b1x - b1

                modFileAPI.BitArray_SetBits(retRowBitsG4, CCITT_Group4CodeBits_Horz, g4bufPos, -1)
                g4bufPos += CCITT_Group4CodeBits_Horz.Length

                ' The run-length code is dependent on whether it's from a Black/White run.
                retHuffmanCodeBits = CCITT_Bits_GetHuffmanRunLengthCode(runLengthA0a1, bgRunning, "")
                modFileAPI.BitArray_SetBits(retRowBitsG4, retHuffmanCodeBits, g4bufPos, -1)
                g4bufPos += retHuffmanCodeBits.Length

                ' The color is flipped for the second run and flipped back after it, as in the
                ' string-based encoder.
                bgRunning = Not bgRunning

                retHuffmanCodeBits = CCITT_Bits_GetHuffmanRunLengthCode(runLengthA1a2, bgRunning, "")
                modFileAPI.BitArray_SetBits(retRowBitsG4, retHuffmanCodeBits, g4bufPos, -1)
                g4bufPos += retHuffmanCodeBits.Length

                bgRunning = Not bgRunning

                ' ----- Loop back to top.
                ai = b1x
            End If

            If ai >= imgWidth Then
                Exit Do
            End If

            If b1 >= imgWidth Then
            End If
        Loop

        ' Trims to exactly the bits written, so Length equals retNumG4bits.
        retRowBitsG4.Length = g4bufPos


        retNumG4bits = g4bufPos

    End Sub


    '' ----- CCITT Group4 uncompression to raster bytes
    Public Function CCITT_G4bytesToRasterBytes(ByRef imgData() As Byte, imgWidth As Integer, _
            imgHeight As Integer) As Byte()

        ' ----- Vars
        Dim bitEval As Boolean

        Dim elementx As Integer = 0
        Dim rowID As Integer = 0
        Dim gr As Integer = 0
        Dim byteSHIFTER As Integer = 0

        Dim endPos As Integer = imgData.Length

        Dim elementS As Integer = imgData.Length * 8
        Dim thresholdA As Integer = imgData.Length * 8

        Dim currPos As Integer = 0
        Dim addedPos As Integer = 0

        Dim checker As New BitArray(0)
        Dim IsBlack As Boolean = False
        Dim elementSum As Integer = 0
        Dim elementRL As Integer = 0
        Dim elementNB As Integer = 0
        Dim elementP As Boolean = False
        Dim passElements As Integer = 0
        Dim elementR(0) As Integer
        Dim nR As Integer = 0
        Dim elementF(0) As Integer
        Dim nE As Integer = 1
        ' ----- Verify this is done correctly.
        elementF(0) = imgWidth  '# Make array with image width in it.
        Dim paddingA As Integer = 8 - imgWidth Mod 8

        Do
            ' Unread bits reach elementS only when the whole input is buffered and none is
            ' consumed, as with empty input, where evaluation runs on an empty checker.
            If (addedPos - currPos) < elementS Then
                If byteSHIFTER >= endPos And currPos >= addedPos Then Exit Do
            Else
                GoTo Group4Evaluation
            End If

Group4Section:
            '' ----- I cannot find the error here.
            Dim [rem] As Integer = endPos - byteSHIFTER
            ' All remaining bytes are appended in one step. Later passes reach this with [rem] at
            ' zero and append nothing.
            BitArray_AppendBytes(checker, imgData, byteSHIFTER, [rem])

            addedPos += 8 * [rem]
            byteSHIFTER += [rem]

Group4Evaluation:
            bitEval = CCITT_Bits_GetGroup4RunLength(checker, currPos, _
                                                    IsBlack, elementSum, elementF, _
                                                    nE, elementRL, elementNB, elementP)

            '' ----- Left code for debug purposes.
            If elementRL = -1 Then
                elementRL = elementRL
            End If

            ' A failed decode with no end-of-row marker means more bits are needed. Once all input
            ' is appended there is nothing to add, so decoding stops.
            If (bitEval = False) And ((elementRL <> (-1))) Then
                If byteSHIFTER < endPos Then
                    GoTo Group4Section
                Else : Exit Do
                End If
            Else
                currPos += elementNB

                ' elementP is the callee's ByRef isHCode. It turns True after the first run of a
                ' horizontal pair, so the next call reads the second run with no mode code.
                ' Counting calls to two clears it once both runs are in.
                If elementP = True Then
                    passElements += 1
                End If

                If passElements Mod 2 = 0 Then
                    elementP = False
                    passElements = 0
                End If

                If elementRL <> -1 Then
                    ' elementR holds cumulative change positions for this row. Example: runs of 3,
                    ' 5 and 2 give 3, 8 and 10. At row end these become the reference line in
                    ' elementF.
                    ReDim Preserve elementR(nR)
                    If nR > 0 Then
                        elementR(nR) = elementR(nR - 1) + elementRL
                    Else
                        elementR(nR) = elementRL
                    End If
                    nR += 1

                    If IsBlack = True Then
                    End If

                    elementSum += elementRL

                    IsBlack = Not IsBlack

                    '' ----- Evaluate row width for all black lines to avoid skipping lines.
                    If elementSum >= imgWidth And (Not elementP) Then
                        elementSum = elementSum

                        ' Here a full row is not waiting for a second horizontal run, so it is
                        ' checked for a trailing EOL. If the EOL is present, its 12 bits are
                        ' skipped and reading continues. Otherwise the row is closed below.
                        If checker.Length - currPos >= 11 AndAlso BitArray_CompareToString(checker, currPos, "00000000000") Then
                            currPos += 12
                            Continue Do
                        Else
                            elementSum = elementSum
                        End If
                    Else
                        Continue Do
                    End If
                End If

                '' ----- End of Row condition.
                ' Detected by 11 zeros (00000000000) or by a completed row width.
                rowID += 1
                elementP = False
                passElements = 0
                gr += 1
                elementx = 0

                '' ----- Confirm image width is attained.
                If gr >= imgHeight Then
                    gr = gr
                End If

                elementSum = 0
                IsBlack = False

                If rowID >= imgHeight Then
                    Exit Do
                End If

                ' ----- Manage the array containing cumulative added pixels in each row.
                If nR > 0 Then

                    ' The next row is decoded against these positions. A row with no runs leaves a
                    ' reference holding only imgWidth, the same as the all-white line before row
                    ' 0.
                    ReDim elementF(nR - 1)
                    ArrayL_CopyTo_ArrayL(elementR, elementF, 0, nR - 1, 0)

                    nE = nR
                Else
                    ReDim elementF(0)
                    elementF(0) = imgWidth
                    nE = 1
                End If

                nR = 0
                elementRL = 0
            End If
        Loop


        Dim retBytes(0) As Byte
        ' Packs the addedPos buffered input bits back into bytes. The decoded run positions are
        ' not written into it.
        BitArray_ConvertToByteArray(checker, addedPos, retBytes)

        Return retBytes

    End Function


    Public Function CCITT_RasterBytes1bitToGroup4( _
            ByRef imgData() As Byte, _
            imgWidth As Integer, _
            imgHeight As Integer, _
            rowsPaddedToBits As Integer, _
            ByRef retG4bytes() As Byte, _
            Optional includeEOFB As Boolean = True) _
            As Boolean

        ' ----- Raster bytes contain each pixel in 1 BIT INDICATOR for color,
        ' ----- EOR padded, starting from top-left to bottom-right as entered.
        ' ----- White=0, Black=1

        ' ----- Vars
        Dim bytesPerRow As Integer = imgWidth \ 8
        ' bytesPerRow is imgWidth / 8 rounded up. Example: 100 pixels gives 13 bytes.
        Dim FloatValue As Double = imgWidth / 8
        If FloatValue > bytesPerRow Then
            bytesPerRow += 1
        End If

        ' ----- Insert the img width in bits, padded to bytes.
        If rowsPaddedToBits > 1 Then
            ' Rounds the row byte count up to a multiple of rowsPaddedToBits \ 8. Example: 32
            ' gives nb 4 and turns 13 into 16. Values from 2 to 7 make nb zero, and the Mod then
            ' throws DivideByZeroException.
            Dim nb As Integer = rowsPaddedToBits \ 8
            ' Any non-zero remainder counts as True.
            If bytesPerRow Mod nb Then
                bytesPerRow += nb - (bytesPerRow Mod nb)
            End If
        End If

        ' Row 0 is coded against an all-white reference line.
        Dim prevRowBits As New System.Collections.BitArray(imgWidth)
        prevRowBits.SetAll(False)
        Dim currRowBits As New System.Collections.BitArray(imgWidth)

        Dim g4Bits As System.Collections.BitArray = Nothing
        Dim g4NumBits As Integer = 0

        ' Starts at one bit per input byte and is enlarged below when short.
        Dim g4bitsMaster As New System.Collections.BitArray(imgData.Length)
        Dim g4bitsMasterPos As Integer = 0
        Dim g4bitsMasterLength As Integer = 0

        Dim byteOffsetCount As Integer = 0
        Dim strTest As String = ""

        For rowNum As Integer = 0 To imgHeight - 1

            '# Extract 1-bit values from the next row.
            CCITT_RasterBytes1bitToGroup4_GetRasterBitsFromRasterRow( _
                    imgData, _
                    imgWidth, _
                    byteOffsetCount, _
                    currRowBits)

            '# Encode/compress the row into Group4 code and add codes to the master g4bitstring.
            CCITT_RasterBytes1bitToGroup4_GetG4bitsFromRasterRow( _
                    currRowBits, _
                    prevRowBits, _
                    imgWidth, _
                    g4Bits, _
                    g4NumBits, _
                    (rowNum = 0))

            If g4NumBits Mod 8 <> 0 Then
                g4NumBits = g4NumBits
            End If

            '# Resize the master g4 array if it's too small for the next bits.
            If g4bitsMaster.Length < g4bitsMasterPos + g4NumBits Then
                ' Example: pos 1000 plus 50 new bits in a length of 1020 grows the array to 2100.
                g4bitsMaster.Length = (g4bitsMasterPos + g4NumBits) * 2
            End If

            '# Add current row encoding to master g4bits.
            modFileAPI.BitArray_SetBits(g4bitsMaster, g4Bits, g4bitsMasterPos, g4NumBits)
            ' The next row needs its own copy of currRowBits as reference, because the next
            ' extraction refills currRowBits.
            g4bitsMasterPos += g4NumBits


            '# Loop back.
            prevRowBits = New System.Collections.BitArray(currRowBits)

            ' Each row starts at a multiple of the padded row size. Example: 16 bytes per row puts
            ' row 3 at byte 48.
            byteOffsetCount += bytesPerRow

        Next

        ' EOFB is two 12-bit EOL codes, 24 bits in all.
        If includeEOFB = True Then
            '# Add the EOFB at the end of the g4 bits (Could be used for MODE 25.) 
            modFileAPI.BitArray_SetBitsByString(g4bitsMaster, "000000000001000000000001", g4bitsMasterPos)       '# "EOFB"
            g4bitsMasterPos += Len("000000000001000000000001")
        End If

        ' Only the first g4bitsMasterPos bits are packed. The extra capacity is not output.
        modFileAPI.BitArray_ConvertToByteArray(g4bitsMaster, g4bitsMasterPos, retG4bytes)


        ' Always returns True.
        Return True

    End Function


    ''' <summary>
    ''' Decodes one run starting at currPos and returns its length and the bits used. Pass codes add
    ''' b2 - currX and loop, and the run ends at a vertical or horizontal code. Example: currX 10, a
    ''' pass with b2 25, then V0 with b1 30 gives 15 + 5 = 20. Returns False with zero outputs when
    ''' no mode or run code can be read. Eleven zeros give a run of -1 and 12 bits.
    ''' </summary>
    Public Function CCITT_Bits_GetGroup4RunLength( _
            ByRef bitString As System.Collections.BitArray, _
            currPos As Integer, _
            RunIsBlack As Boolean, _
            currX As Integer, _
            ByRef prevLineLengths() As Integer, _
            prevLineLengthCount As Integer, _
            ByRef theRunLength As Integer, _
            ByRef numBitsRead As Integer, _
            ByRef isHCode As Boolean _
            ) As Boolean

        '# REF: https://www.itu.int/rec/dologin_pub.asp?lang=e&id=T-REC-T.6-198811-S!!PDF-E&type=item
        '# REF: https://www.itu.int/rec/dologin_pub.asp?lang=e&id=T-REC-T.4-199904-S!!PDF-E&type=items

        Dim isPassCode As Boolean, isHorzCode As Boolean, isVertCode As Boolean
        Dim vCodeHorizOffset As Integer, numBits As Integer

        ' ===========================================================================
        '# Declarations:
        '#
        '# A0  (a0)                     The reference "change" position at the beginning of every run.
        '# B1  (b1)                     The first changing position on the line above to the RIGHT of a0.
        '# B2  (b2)                     Second changing element on the line above to the RIGHT of a0.

        Dim a0 As Integer
        Dim b1 As Integer, b2 As Integer
        Dim evaluation As Boolean

        Dim runLength As Integer
        Dim runBits As Integer

        Do
            a0 = currX
            b1 = 0
            b2 = 0

            ' With isHCode already True, the mode code was read on an earlier call, so go straight
            ' to the second run length of the horizontal pair.
            If isHCode = True Then GoTo HCode

            evaluation = CCITT_Bits_GetGroup4VCodeInfo(bitString, isPassCode, isHorzCode, isVertCode, vCodeHorizOffset, numBits, currPos)

            If evaluation = False Then
                theRunLength = 0
                numBitsRead = 0
                Return False
            Else
                runBits += numBits
                currPos += numBits
            End If

            CCITT_GetGroup4B1andB2(currX, prevLineLengths, prevLineLengthCount, b1, b2, RunIsBlack)

            If isVertCode = True Then
                ' The vertical offset places a1 relative to b1, so the run is a1 - a0. Example:
                ' currX 10, b1 14 and offset -2 give a run of 2.
                runLength += b1 - currX + vCodeHorizOffset
                GoTo Finished

            ElseIf isPassCode = True Then
                ' ----- Pass code: continue from b2.
                runLength += b2 - currX
                currX = b2

            Else
                Exit Do
            End If
        Loop

        If isHorzCode = False Then GoTo NoBits


        '# Get the next run-length numeric value into a0a1.
HCode:
        ' vCodeHorizOffset is reused here to receive the decoded run length.
        evaluation = CCITT_Bits_GetHuffmanRunLength(bitString, currPos, RunIsBlack, vCodeHorizOffset, numBits)

        If evaluation = False Then
            theRunLength = 0
            numBitsRead = 0
            Return False
        Else
            runLength += vCodeHorizOffset
            runBits += numBits
            ' Set after each horizontal run. The caller counts calls to know when the pair is
            ' complete and clears it.
            isHCode = True
        End If

        GoTo Finished

NoBits:
        ' Eleven zeros start an EOL code of 000000000001, so 12 bits are consumed and the run is
        ' marked -1.
        If BitArray_CompareToString(bitString, currPos, "00000000000") Then
            ' ----- For EOFB reference:  EOL (000000000001)
            runLength = -1    ' ----- Designates "End of Row"; Only after seeing 11 zeros in a row.
            runBits = 12
        End If

Finished:
        numBitsRead = runBits
        theRunLength = runLength

        If runLength = -1 Then
            runLength = runLength   '' DEBUG.
        End If

        Return True

    End Function

    ''' <summary>
    ''' Classifies the mode code by the distance d from currPos to the first 1 bit. A d of 0 is V0,
    ''' 2 is horizontal and 3 is pass. A d of 1, 4 or 5 gives the 3, 6 and 7 bit vertical codes. The
    ''' bit after that first 1 gives the side: 1 means right and 0 means left.
    ''' </summary>
    Private Function CCITT_Bits_GetGroup4VCodeInfo( _
            ByVal bitString As System.Collections.BitArray, _
            ByRef isPassCode As Boolean, _
            ByRef isHorzCode As Boolean, _
            ByRef isVertCode As Boolean, _
            ByRef VCodeHoffset As Integer, _
            ByRef numBitsRead As Integer, _
            Optional currPos As Integer = 1) _
            As Boolean

        '# REF: https://www.itu.int/rec/dologin_pub.asp?lang=e&id=T-REC-T.6-198811-S!!PDF-E&type=item
        '# REF: https://www.itu.int/rec/dologin_pub.asp?lang=e&id=T-REC-T.4-199904-S!!PDF-E&type=items


        ' ----- Prepare return values.
        VCodeHoffset = 0
        isHorzCode = False
        isVertCode = False
        isPassCode = False

        Dim bitPos1 As Integer
        Dim bitPos2 As Integer

        ' ===========================================================================
        ' ----- Process (starting at currPos):
        '# Always look for a 1-bit (Vertical ) at the beginning, unless EOL.
        '# If 1, then return the v-bit offset (where 0 = a0a1 offset).
        '# If not 1, then check if Horizontal/Pass code and return appropriately.

        ' ===========================================================================
        ' ----- Algorithm:

        bitPos1 = BitArray_Instr(currPos, bitString, True, False)

        If bitPos1 = currPos Then
            ' ----- Vertical code V0 (1)
            numBitsRead = 1
            VCodeHoffset = 0
            isVertCode = True
            Return True

        ElseIf bitPos1 = currPos + 2 Then
            ' ----- Horizontal code (001)
            numBitsRead = 3
            VCodeHoffset = 0
            isHorzCode = True
            Return True

        ElseIf bitPos1 = currPos + 3 Then
            ' ----- Pass code (0001)
            numBitsRead = 4
            VCodeHoffset = 0
            isPassCode = True
            Return True

        Else
            bitPos2 = BitArray_Instr(bitPos1 + 1, bitString, True, False)
            ' No further 1 bit after the first means the vertical code cannot be completed from
            ' the buffered bits.
            If bitPos2 < 1 Then
                ' ----- End of row codes.
                Return False
            End If

            ' ----- Convert Bits to Offset.

            ' ----- Grab a0a1 and a1a2 bit differences to use to develop offset.
            bitPos1 = bitPos1 - currPos + 1
            ' Both positions are now one-based from currPos. Example: currPos 10 followed by
            ' 0000011 puts the 1s at 15 and 16, giving 6 and 7, so VR3 with offset +3 and 7 bits
            ' read.
            bitPos2 = bitPos2 - currPos + 1
            If bitPos1 = 2 Then
                numBitsRead = 3
                If bitPos2 = 3 Then
                    VCodeHoffset = 1        '# If a0a1 = 2 bits.
                    isVertCode = True
                Else
                    VCodeHoffset = -1       '# If a0a1 = 2 bits. 
                    isVertCode = True
                End If
                Return True

            ElseIf bitPos1 = 5 Then
                numBitsRead = 6
                If bitPos2 = 6 Then
                    VCodeHoffset = 2        '# If a0a1 = 5 bits. ( 5 = 4 + 1 )
                    isVertCode = True
                Else
                    VCodeHoffset = -2       '# If a0a1 = 5 bits. 
                    isVertCode = True
                End If
                Return True

            ElseIf bitPos1 = 6 Then
                numBitsRead = 7
                If bitPos2 = 7 Then
                    VCodeHoffset = 3        '# If a0a1 = 6 bits. ( 6 = 4 + 1 + 1 ) 
                    isVertCode = True
                Else
                    VCodeHoffset = -3       '# If a0a1 = 6 bits. 
                    isVertCode = True
                End If
                Return True

            Else
                '# Error, as this should never happen.
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Walks the stream in the same way as the raster decoder. Returns the pixel sum of the row in
    ''' progress at exit and the number of rows closed.
    ''' </summary>
    Public Function CCITT_Bits_GetDecodedImageSize( _
            ByRef imgData() As Byte, _
            ByVal imgWidth As Integer, _
            ByVal imgHeight As Integer, _
            Optional reverseBits As Boolean = False _
            ) _
            As System.Drawing.Size

        ' ----- Vars
        Dim bitEval As Boolean

        Dim elementx As Integer = 0
        Dim rowID As Integer = 0
        Dim gr As Integer = 0
        Dim byteSHIFTER As Integer = 0

        Dim endPos As Integer = imgData.Length

        Dim elementS As Integer = imgData.Length * 8
        Dim thresholdA As Integer = imgData.Length * 8

        Dim currPos As Integer = 0
        Dim addedPos As Integer = 0

        Dim checker As New BitArray(0)
        Dim IsBlack As Boolean = False
        Dim elementSum As Integer = 0
        Dim elementRL As Integer = 0
        Dim elementNB As Integer = 0
        Dim elementP As Boolean = False
        Dim passElements As Integer = 0
        Dim elementR(0) As Integer
        Dim nR As Integer = 0
        Dim elementF(0) As Integer
        Dim nE As Integer = 1
        ' ----- Verify this is done correctly.
        elementF(0) = imgWidth  '# Make array with image width in it.
        Dim paddingA As Integer = 8 - imgWidth Mod 8

        Do
            If (addedPos - currPos) < elementS Then
                If byteSHIFTER >= endPos And currPos >= addedPos Then Exit Do
            Else
                GoTo Group4Evaluation
            End If

Group4Section:
            '' ----- I cannot find the error here.
            Dim [rem] As Integer = endPos - byteSHIFTER
            BitArray_AppendBytes(checker, imgData, byteSHIFTER, [rem])

            addedPos += 8 * [rem]
            byteSHIFTER += [rem]

Group4Evaluation:
            bitEval = CCITT_Bits_GetGroup4RunLength(checker, currPos, _
                                                    IsBlack, elementSum, elementF, _
                                                    nE, elementRL, elementNB, elementP)

            '' ----- Left code for debug purposes.
            If elementRL = -1 Then
                elementRL = elementRL
            End If

            If (bitEval = False) And ((elementRL <> (-1))) Then
                If byteSHIFTER < endPos Then
                    GoTo Group4Section
                Else : Exit Do
                End If
            Else
                currPos += elementNB

                If elementP = True Then
                    passElements += 1
                End If

                If passElements Mod 2 = 0 Then
                    elementP = False
                    passElements = 0
                End If

                If elementRL <> -1 Then
                    ReDim Preserve elementR(nR)
                    If nR > 0 Then
                        elementR(nR) = elementR(nR - 1) + elementRL
                    Else
                        elementR(nR) = elementRL
                    End If
                    nR += 1

                    If IsBlack = True Then
                    End If

                    elementSum += elementRL

                    IsBlack = Not IsBlack

                    '' ----- Evaluate row width for all black lines to avoid skipping lines.
                    If elementSum >= imgWidth And (Not elementP) Then
                        elementSum = elementSum

                        If checker.Length - currPos >= 11 AndAlso BitArray_CompareToString(checker, currPos, "00000000000") Then
                            currPos += 12
                            Continue Do
                        Else
                            elementSum = elementSum
                        End If
                    Else
                        Continue Do
                    End If
                End If

                '' ----- End of Row condition.
                ' Detected by 11 zeros (00000000000) or by a completed row width.
                rowID += 1
                elementP = False
                passElements = 0
                gr += 1
                elementx = 0

                '' ----- Confirm image width is attained.
                If gr >= imgHeight Then
                    gr = gr
                End If

                elementSum = 0
                IsBlack = False

                If rowID >= imgHeight Then
                    Exit Do
                End If

                ' ----- Manage the array containing cumulative added pixels in each row.
                If nR > 0 Then

                    ReDim elementF(nR - 1)
                    ArrayL_CopyTo_ArrayL(elementR, elementF, 0, nR - 1, 0)

                    nE = nR
                Else
                    ReDim elementF(0)
                    elementF(0) = imgWidth
                    nE = 1
                End If

                nR = 0
                elementRL = 0
            End If
        Loop


        ' elementSum is reset whenever a row closes, so the width reflects only the row in
        ' progress when the loop ends.
        Return New System.Drawing.Size(elementSum, rowID)

    End Function

    ''' <summary>
    ''' Same walk over a binary string with eight characters per byte, refilled in batches.
    ''' reverseBits reverses the bit order of each byte.
    ''' </summary>
    Public Function CCITT_GetDecodedImageSize( _
            ByRef imgData() As Byte, _
            ByVal imgWidth As Integer, _
            ByVal imgHeight As Integer, _
            Optional reverseBits As Boolean = False _
            ) _
            As System.Drawing.Size

        ' ----- Vars
        Dim bitEval As Boolean

        Dim elementx As Integer = 0
        Dim rowID As Integer = 0
        Dim gr As Integer = 0
        Dim byteSHIFTER As Integer = 0

        Dim endPos As Integer = imgData.Length

        Dim elementS As Integer = 2000
        Dim thresholdA As Integer = 2000

        Dim currPos As Integer = 0
        Dim addedPos As Integer = 0

        Dim checker As New StringBuilder
        Dim IsBlack As Boolean = False
        Dim elementSum As Integer = 0
        Dim elementRL As Integer = 0
        Dim elementNB As Integer = 0
        Dim elementP As Boolean = False
        Dim passElements As Integer = 0
        Dim elementR(0) As Integer
        Dim nR As Integer = 0
        Dim elementF(0) As Integer
        Dim nE As Integer = 1
        ' ----- Verify this is done correctly.
        elementF(0) = imgWidth  '# Make array with image width in it.
        Dim paddingA As Integer = 8 - imgWidth Mod 8

        Do
            ' Refills once fewer than 2000 unread bits remain. With more buffered, it evaluates
            ' without reading.
            If (addedPos - currPos) < elementS Then
                If byteSHIFTER >= endPos And currPos >= addedPos Then Exit Do
            Else
                GoTo Group4Evaluation
            End If

Group4Section:
            ' ----- Drop the bits already read and append the next bytes.
            addedPos -= currPos
            checker.Remove(0, currPos)
            currPos = 0
            For d As Integer = 0 To (thresholdA \ 8 - 1)
                If byteSHIFTER < endPos Then
                    checker.Append(Convert_Dec2Bin(imgData(byteSHIFTER), reverseBits))
                    addedPos += 8
                    byteSHIFTER += 1
                Else
                    Exit For
                End If
            Next

Group4Evaluation:
            Dim strTemp As String = checker.ToString
            bitEval = CCITT_GetGroup4RunLength(strTemp, _
                currPos + 1, IsBlack, elementSum, elementF, _
                nE, elementRL, elementNB, elementP)

            '' ----- Left code for debug purposes.
            If elementRL = -1 Then
                elementRL = elementRL
            End If

            If (bitEval = False) And ((elementRL <> (-1))) Then
                If byteSHIFTER < endPos Then
                    GoTo Group4Section
                Else : Exit Do
                End If
            Else
                currPos += elementNB

                If elementP = True Then
                    passElements += 1
                End If

                If passElements Mod 2 = 0 Then
                    elementP = False
                    passElements = 0
                End If

                If elementRL <> -1 Then
                    ReDim Preserve elementR(nR)
                    If nR > 0 Then
                        elementR(nR) = elementR(nR - 1) + elementRL
                    Else
                        elementR(nR) = elementRL
                    End If
                    nR += 1

                    If IsBlack = True Then
                    End If

                    elementSum += elementRL

                    IsBlack = Not IsBlack

                    '' ----- Evaluate row width for all black lines to avoid skipping lines.
                    If elementSum >= imgWidth And (Not elementP) Then
                        elementSum = elementSum

                        If checker.Length - currPos >= 11 AndAlso checker.ToString(currPos, 11) = "00000000000" Then
                            currPos += 12
                            Continue Do
                        Else
                            elementSum = elementSum
                        End If
                    Else
                        Continue Do
                    End If
                End If

                '' ----- End of Row condition.
                ' Detected by 11 zeros (00000000000) or by a completed row width.
                rowID += 1
                elementP = False
                passElements = 0
                gr += 1
                elementx = 0

                '' ----- Confirm image width is attained.
                If gr >= imgHeight Then
                End If

                elementSum = 0
                IsBlack = False

                If rowID >= imgHeight Then
                    Exit Do
                End If

                ' ----- Manage the array containing cumulative added pixels in each row.
                If nR > 0 Then

                    ReDim elementF(nR - 1)
                    ArrayL_CopyTo_ArrayL(elementR, elementF, 0, nR - 1, 0)

                    nE = nR
                Else
                    ReDim elementF(0)
                    elementF(0) = imgWidth
                    nE = 1
                End If

                nR = 0
                elementRL = 0
            End If
        Loop


        Return New System.Drawing.Size(elementSum, rowID)

    End Function

#End Region


#Region "Conversions"


    '' ----- Extract binary value from loop to expedite process
    Private Function Convert_Dec2Bin(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String
        ' Pads to whole bytes with zeros in front, then reverses the digit order with ReverseBits.
        ' Example: 6 gives 00000110, or 01100000 with ReverseBits. 0 gives 00000000 either way.
        Convert_Dec2Bin = Convert.ToString(lDec, 2)
        Dim l As Integer = Convert_Dec2Bin.Length
        Dim [rem] As Integer = l Mod 8
        If [rem] <> 0 Then
            Convert_Dec2Bin = New String("0"c, 8 - [rem]) + Convert_Dec2Bin
        End If
        If ReverseBits Then
            Convert_Dec2Bin = StrReverse(Convert_Dec2Bin)
        End If

    End Function

#End Region

#Region "ArrayL Functions"

    ''' <summary>
    ''' Copies all the values from one ArrayL object to another ArrayL object.
    ''' Destination array will be resized as needed to accept all of the source array values
    ''' starting at the dstFirstItem offset (base 0).
    ''' </summary>
    ''' <param name="srcFirstItem">Base 0 offset of first source array item. Default = 0.</param>
    ''' <param name="srcLastItem">Base 0 offset of last source array item. Default = -1.</param>
    ''' <param name="dstFirstItem">Base 0 offset of first destination array item. Default = 0.</param>
    Private Function ArrayL_CopyTo_ArrayL( _
            ByRef srcArray() As Integer, _
            ByRef dstArray() As Integer, _
            Optional ByVal srcFirstItem As Integer = 0, _
            Optional ByVal srcLastItem As Integer = -1, _
            Optional ByVal dstFirstItem As Integer = 0) _
            As Boolean

        Dim srcUB As Integer = -1
        Dim dstUB As Integer = -1
        Dim cISize As Integer

        ' ----- QuickElement bound checks.
        srcUB = ArrayL_GetUBound(srcArray)
        ' An upper bound of -1 from ArrayL_GetUBound is treated as an empty source, and nothing is
        ' copied.
        If srcUB = -1 Then Return False
        ' A srcLastItem of -1 means through the last source element.
        If srcLastItem = -1 Then srcLastItem = srcUB
        If srcFirstItem > srcLastItem Then Return False
        cISize = srcLastItem - srcFirstItem + 1

        ' ----- Verify that array is sized large enough.
        dstUB = ArrayL_GetUBound(dstArray)
        ' The destination is only grown, never shrunk. Example: 5 source items at dstFirstItem 2
        ' need an upper bound of at least 6.
        If dstUB < dstFirstItem + cISize - 1 Then
            ReDim Preserve dstArray(dstFirstItem + cISize - 1)
            dstUB = dstFirstItem + cISize - 1
        End If

        ' ----- Do the copy.
        Array.Copy(srcArray, srcFirstItem, dstArray, dstFirstItem, cISize)

        ' True only when a copy was made.
        Return True
    End Function

#End Region

End Module
