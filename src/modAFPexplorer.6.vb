' Turns one parsed PCL field into a short readable description, and reads a run of bytes as code
' page 1252 text. AFPexp_GetPCLfieldInformation branches on the field type string. Plain text has
' its line breaks flattened. Each recognised escape-sequence pattern (the # stands for the numeric
' value) is handed to its modPCL decoder, and the decoded value is then labelled with units or
' wording. Any unrecognised type simply echoes the raw parameter. ArrayB_GetString clamps the
' requested byte range to the array before decoding, so an overlong read returns the tail instead
' of failing. Neither routine keeps state between calls.
Imports System.Text


Partial Module modAFPexplorer


    '       FUNCTION
    ' -------------------
    '----------------------------------------------------------------
    '   DESCRIPTION:
    '   Returns PCL field information.
    '----------------------------------------------------------------

    Function AFPexp_GetPCLfieldInformation(ByVal fieldTypeSTR As String, ByRef fieldData() As Byte, ByVal theFieldLength As Integer, ByVal theFieldParam As String, ByVal dataIsEBCDIC As Boolean) As String
        ' ------------------------------------------------------------------------------------------
        Dim v_JOB_TextWrap As Boolean
        ' These locals act as general scratch slots, whatever their names say: v_JOB_NumCopies
        ' holds any integer result, v_JOB_UEL any text result, v_JOB_OffsetLE any fractional
        ' result, and v_JOB_TextWrap any yes/no result, across all the cases below.
        Dim v_JOB_NumCopies As Integer
        Dim v_JOB_UEL As String = ""
        Dim v_JOB_OffsetLE As Double
        Dim v_JOB_OffsetSE As Double
        Dim v_JOB_DSrez As Integer
        '
        Dim pclTXT As String = ""
        Dim fntStr As String = ""
        Dim fntDimNum As Double = Val(theFieldParam)
        Dim pclInfoStr As String

        ' Select PCL field type
        Select Case fieldTypeSTR
            ' Carriage return and line feed are each replaced on their own, so a CRLF pair turns
            ' into two spaces. For example "A" & vbCrLf & "B" gives "A  B", which keeps the
            ' description on one line.
            Case "PCL_Text"
                '   Assigns only theFieldParam to pclInfoStr
                pclInfoStr = theFieldParam
                '   Remove return chars in text
                pclInfoStr = Replace(pclInfoStr, vbCr, " ")
                pclInfoStr = Replace(pclInfoStr, vbLf, " ")
            ' Every other field type is matched as an exact escape-sequence string. Each case
            ' passes the raw parameter to its decoder and then reads back the scratch variable it
            ' handed over.
            Case Else
                Select Case fieldTypeSTR

                    Case "Esc%#X"
                        ' PCL UEL
                        modPCL.PCL_GetFieldInfo_JOB_UEL(theFieldParam, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&s#C"
                        modPCL.PCL_GetFieldInfo_JOB_TextWrap(theFieldParam, v_JOB_TextWrap)
                        ' Assigning the Boolean to the String goes through VB's implicit
                        ' conversion, so the description reads "True" or "False".
                        pclInfoStr = v_JOB_TextWrap

                    Case "Esc&l#X"
                        modPCL.PCL_GetFieldInfo_JOB_NumCopies(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc&l#S"
                        ' Only the text slot is shown here. The integer passed beside it is not
                        ' read by this function, and the same holds for the other decoders called
                        ' with both slots.
                        modPCL.PCL_GetFieldInfo_JOB_SimDuplex(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&l#U"
                        modPCL.PCL_GetFieldInfo_JOB_OffsetLE(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE

                    Case "Esc&l#Z"
                        modPCL.PCL_GetFieldInfo_JOB_OffsetSE(theFieldParam, v_JOB_OffsetSE)
                        pclInfoStr = v_JOB_OffsetSE

                    Case "Esc&a#G"
                        modPCL.PCL_GetFieldInfo_JOB_SelSide(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&l#G"
                        modPCL.PCL_GetFieldInfo_JOB_OutBin(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&u#D"
                        modPCL.PCL_GetFieldInfo_JOB_Resolution(theFieldParam, v_JOB_DSrez)
                        ' An integer result of 600 would be shown as "600dpi", with no space
                        ' before the unit.
                        pclInfoStr = v_JOB_DSrez & "dpi"


                    Case "Esc&l#A"
                        Dim v_PAGE_PaperSizeW As Double
                        Dim v_PAGE_PaperSizeH As Double
                        modPCL.PCL_GetFieldInfo_PAGE_PaperSize(theFieldParam, v_JOB_NumCopies, v_JOB_UEL, v_PAGE_PaperSizeW, v_PAGE_PaperSizeH)
                        ' Width and height are always shown with two decimals, and the doubled
                        ' quote inside the literal prints a single inch mark. A width of 8.5 and a
                        ' height of 11 give the decoder's text followed by (8.50" x 11.00").
                        pclInfoStr = v_JOB_UEL & " (" & Format(v_PAGE_PaperSizeW, "#0.00") & """ x " & Format(v_PAGE_PaperSizeH, "#0.00") & """)"

                    Case "Esc&l#P"
                        modPCL.PCL_GetFieldInfo_PAGE_PageLen(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc&l#H"
                        modPCL.PCL_GetFieldInfo_PAGE_PaperSrc(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&l#O"
                        modPCL.PCL_GetFieldInfo_PAGE_Orient(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&a#P"
                        modPCL.PCL_GetFieldInfo_PAGE_PrintDir(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc&c#T"
                        modPCL.PCL_GetFieldInfo_PAGE_CharDir(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&t#P"
                        modPCL.PCL_GetFieldInfo_PAGE_TxtParse(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&a#L"
                        modPCL.PCL_GetFieldInfo_PAGE_MrgnLeft(theFieldParam, v_JOB_NumCopies)
                        ' Left and right margins are reported as column numbers, while the top
                        ' margin below is reported as a row number.
                        pclInfoStr = "Column # " & v_JOB_NumCopies

                    Case "Esc&a#M"
                        modPCL.PCL_GetFieldInfo_PAGE_MrgnRight(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = "Column # " & v_JOB_NumCopies

                    Case "Esc&l#E"
                        modPCL.PCL_GetFieldInfo_PAGE_MrgnTop(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = "Row # " & v_JOB_NumCopies

                    Case "Esc&k#H"
                        modPCL.PCL_GetFieldInfo_PAGE_HMindex(theFieldParam, v_JOB_OffsetLE)
                        ' The value is shown as a count of 1/120-inch units, so 12 displays as 12
                        ' x 1/120". The vertical index below uses 1/48-inch units in the same way.
                        pclInfoStr = v_JOB_OffsetLE & " x 1/120"""

                    Case "Esc&l#C"
                        modPCL.PCL_GetFieldInfo_PAGE_VMindex(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " x 1/48"""

                    Case "Esc&l#D"
                        modPCL.PCL_GetFieldInfo_PAGE_LnPerInch(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc&l#F"
                        modPCL.PCL_GetFieldInfo_PAGE_TxtLength(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc&l#L"
                        modPCL.PCL_GetFieldInfo_PAGE_PerfSkip(theFieldParam, v_JOB_TextWrap)
                        ' The Boolean is joined as text, so the result reads "Perf=True" or
                        ' "Perf=False".
                        pclInfoStr = "Perf=" & v_JOB_TextWrap


                    Case "Esc&a#R"
                        ' Cursor position is labelled by the unit its command uses: rows or
                        ' columns for the character-grid commands, 1/720-inch units for the
                        ' decipoint commands, and dots for the *p commands.
                        modPCL.PCL_GetFieldInfo_CUR_Vpos_R(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies & " rows"

                    Case "Esc&a#V"
                        modPCL.PCL_GetFieldInfo_CUR_Vpos_DP(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " x 1/720"""

                    Case "Esc*p#Y"
                        modPCL.PCL_GetFieldInfo_CUR_Vpos_D(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies & " dots"


                    Case "Esc&a#C"
                        modPCL.PCL_GetFieldInfo_CUR_Hpos_C(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies & " columns"

                    Case "Esc&a#H"
                        modPCL.PCL_GetFieldInfo_CUR_Hpos_DP(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " x 1/720"""

                    Case "Esc*p#X"
                        modPCL.PCL_GetFieldInfo_CUR_Hpos_D(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies & " dots"


                    Case "Esc&k#G"
                        modPCL.PCL_GetFieldInfo_CUR_LineTerm(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&f#S"
                        modPCL.PCL_GetFieldInfo_CUR_PushPopXY(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL


                    ' The "(" and ")" variants of each font command call the same decoder, so the
                    ' primary and secondary font forms produce identical text. The description
                    ' does not say which font was meant.
                    Case "Esc(s#P"
                        modPCL.PCL_GetFieldInfo_FONT_Spacing(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc)s#P"
                        modPCL.PCL_GetFieldInfo_FONT_Spacing(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL


                    Case "Esc(s#H"
                        modPCL.PCL_GetFieldInfo_FONT_Pitch(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " chars per inch"

                    Case "Esc)s#H"
                        modPCL.PCL_GetFieldInfo_FONT_Pitch(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " chars per inch"


                    Case "Esc(s#V"
                        modPCL.PCL_GetFieldInfo_FONT_PtSize(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " pt"

                    Case "Esc)s#V"
                        modPCL.PCL_GetFieldInfo_FONT_PtSize(theFieldParam, v_JOB_OffsetLE)
                        pclInfoStr = v_JOB_OffsetLE & " pt"


                    Case "Esc(s#S"
                        modPCL.PCL_GetFieldInfo_FONT_Style(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc)s#S"
                        modPCL.PCL_GetFieldInfo_FONT_Style(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL


                    Case "Esc(s#B"
                        modPCL.PCL_GetFieldInfo_FONT_Weight(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc)s#B"
                        modPCL.PCL_GetFieldInfo_FONT_Weight(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL


                    Case "Esc(s#T"
                        modPCL.PCL_GetFieldInfo_FONT_TypeFace(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc)s#T"
                        modPCL.PCL_GetFieldInfo_FONT_TypeFace(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL


                    Case "Esc(#X"
                        modPCL.PCL_GetFieldInfo_FONT_SelID(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc)#X"
                        modPCL.PCL_GetFieldInfo_FONT_SelID(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies


                    Case "Esc&d#D"
                        modPCL.PCL_GetFieldInfo_FONT_ULenable(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    ' This command carries no parameter, so its description is a fixed string.
                    Case "Esc&d@"
                        pclInfoStr = "Underline-OFF"


                    Case "Esc*c#D"
                        modPCL.PCL_GetFieldInfo_FMAN_FontID(theFieldParam, v_JOB_NumCopies)
                        pclInfoStr = v_JOB_NumCopies

                    Case "Esc*c#F"
                        modPCL.PCL_GetFieldInfo_FMAN_FontCtrl(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&n#W"
                        modPCL.PCL_GetFieldInfo_FMAN_FontStrID(theFieldParam, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL


                    Case "Esc*b#M"
                        modPCL.PCL_GetFieldInfo_RAS_CompMethod(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc&f#X"
                        modPCL.PCL_GetFieldInfo_MACRO_MacCtrl(theFieldParam, v_JOB_NumCopies, v_JOB_UEL)
                        pclInfoStr = v_JOB_UEL

                    Case "Esc*c#X"
                        ' No modPCL decoder is used here; Val reads the leading numeric part of
                        ' the parameter. "720" gives 720, and text with no number gives 0, which
                        ' displays as 0 x 1/720".
                        v_JOB_OffsetLE = Val(theFieldParam)
                        pclInfoStr = v_JOB_OffsetLE & " x 1/720"""


                    Case "Esc*c#Y"
                        v_JOB_OffsetLE = Val(theFieldParam)
                        pclInfoStr = v_JOB_OffsetLE & " x 1/720"""


                    Case "Esc*v#S"
                        pclInfoStr = theFieldParam


                    Case "Esc*r#U"
                        pclInfoStr = theFieldParam
                        ' Val followed by CInt rounds a fractional parameter to the nearest
                        ' integer before it is matched, so "3.4" is treated as 3. Values other
                        ' than -3, -4, 1 and 3 keep only the raw parameter. For example "-3"
                        ' becomes "-3 (8 color CMY palette)".
                        Select Case CInt(Val(theFieldParam))
                            Case -3
                                pclInfoStr = pclInfoStr & " (8 color CMY palette)"
                            Case 3
                                pclInfoStr = pclInfoStr & " (8 color RGB palette)"
                            Case 1
                                pclInfoStr = pclInfoStr & " (default 1-bit palette)"
                            Case -4
                                pclInfoStr = pclInfoStr & " (KCMY 4-plane palette)"
                        End Select


                    Case Else
                        ' Unrecognised field types echo the parameter unchanged, so new commands
                        ' still show their value without a dedicated case.
                        pclInfoStr = theFieldParam

                End Select
        End Select

        ' Every branch above assigns pclInfoStr, including both Case Else arms, so a string value
        ' is always returned.
        Return pclInfoStr
    End Function

    ''' <summary>
    ''' Reads strLength bytes from byteArray starting at the zero-based strStartPos and decodes them
    ''' with code page 1252. A read that runs past the end is shortened to the bytes that
    ''' remain, and an empty result comes back as "" rather than raising an error.
    ''' </summary>
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        Dim resultSTR As String = ""
        Dim arrayLen As Integer

        ' The array must exist, because its Length is read before any range check.
        arrayLen = byteArray.Length
        ' The test is true when strStartPos + strLength runs past the end. With an array of 10
        ' bytes, start 6 and length 8: 10 - 13 = -3, so the length is cut to 4 and bytes 6 to 9
        ' are read. With start 6 and length 4 the test gives 1, and the length is left alone.
        If arrayLen - (strStartPos + strLength - 1) < 1 Then
            strLength = arrayLen - strStartPos
        End If
        ' If the start is at or beyond the end, the clamped length is zero or negative. For
        ' example start 12 in a 10-byte array gives -2, and "" is returned before GetString can
        ' raise an error.
        If strLength < 1 Then
            Return ""
        End If


        ' Code page 1252 gives one character per byte on every system (under Mono Encoding.Default
        ' is UTF-8), so the PCL decoders get every byte back. No EBCDIC conversion is done here.
        resultSTR = Encoding.GetEncoding(1252).GetString(byteArray, strStartPos, strLength)

        Return resultSTR
    End Function

End Module
