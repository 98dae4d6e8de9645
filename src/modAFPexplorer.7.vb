' Builds a readable one-line summary of a single DMF field from its numeric type code and its raw
' byte buffer. A Select Case on the type code chooses one DMF_ReadCmd_ reader, passes it the
' buffer, its length and a set of shared local variables, then formats those locals as
' "Name=value" pairs. The same few locals are reused across every case, so a label such as
' RepeatCount or Xrot can come from a variable whose name says something else. Type 19 dispatches
' a second time on a subtype, and any code outside 0 to 20 is read as a header.
Imports System.Drawing.Imaging
Imports System.IO.Directory

Partial Module modAFPexplorer

    ''' <summary>
    ''' Returns the summary text for one field, or an empty string when nothing is decoded.
    ''' fieldData is passed ByRef straight into the readers.
    ''' </summary>
    Function AFPexp_GetDMFfieldInformation(ByVal fieldType As Integer, ByRef fieldData() As Byte, ByVal fieldDataLen As Integer, ByVal dataIsEBCDIC As Boolean) As String
        Dim retInfo As String = ""
        ' Assigning Nothing to these value types gives 0 or False, so a value a reader leaves
        ' unset appears as 0 or False in the summary.
        Dim retVarX As Double = Nothing
        Dim retVarY As Double = Nothing
        Dim retVarR As Double = Nothing
        Dim retVarB As Double = Nothing
        Dim retLinesW As Integer = Nothing
        Dim retTxt As String = ""
        Dim retObjLock As Boolean = False
        Dim retCloseDown As Boolean = Nothing
        Dim retPlainText As Boolean = Nothing
        Dim retFlagVars As Integer = Nothing
        Dim retFlagKeepPars As Integer = Nothing
        ' These single-element arrays are passed only to the header reader, whose page count
        ' decides how many entries are printed.
        Dim pageOffsets(0) As Long
        Dim pageLengths(0) As Integer
        Dim arrByte() As Byte

        '// DMF name for field type.
        Select Case fieldType
            ' The reader takes top before left (Y then X), and the label order follows that, not
            ' the X/Y order used elsewhere.
            Case 0
                DMF_ReadCmd_PageMargins(fieldData, fieldDataLen, retVarY, retVarX, retVarR, retVarB)     '// Set Page Margins.
                fieldType = fieldType
                retInfo = "Top=" & retVarY & "  Left=" & retVarX & "  Right=" & retVarR & "  Bottom=" & retVarB
            Case 1
                DMF_ReadCmd_SetXY(fieldData, fieldDataLen, retVarX, retVarY, retObjLock)     '// Set X and Y position.
                fieldType = fieldType
                retInfo = "X=" & retVarX & "  Y=" & retVarY & "  objLock=" & retObjLock
            Case 2
                DMF_ReadCmd_SetText(fieldData, fieldDataLen, retTxt)     '// Set Text data.
                ReDim arrByte(0)
                fieldType = fieldType
                retInfo = retTxt
            Case 3
                DMF_ReadCmd_Justify(fieldData, fieldDataLen, retTxt)     '// Set Justification.
                fieldType = fieldType
                retInfo = retTxt
            Case 4 '// Set Repeat Justification.
                DMF_ReadCmd_RepJustify(fieldData, fieldDataLen, retTxt)
                fieldType = fieldType
                retInfo = retTxt
            Case 5 '// Set Repeat Text.
                DMF_ReadCmd_RepSetText(fieldData, fieldDataLen, retTxt)
                fieldType = fieldType
                retInfo = retTxt
            Case 6 '// Set Repeat Wordwrap Text.
                DMF_ReadCmd_WordWrap(fieldData, fieldDataLen, retLinesW, retVarX, retTxt)
                fieldType = fieldType
                ' The line count and the second height are printed under the labels retHeight1 and
                ' retHeight2.
                retInfo = "retHeight1=" & retLinesW & "  retHeight2=" & retVarX & "  Text=" & retTxt
            Case 7 '// Position & place image.
                DMF_ReadCmd_ImageStatic(fieldData, fieldDataLen, retTxt)
                fieldType = fieldType
                retInfo = retTxt
            Case 8 '// Display dynamic page segment.
                DMF_ReadCmd_ImageDynamic(fieldData, fieldDataLen, retTxt)
                fieldType = fieldType
                retInfo = retTxt
            Case 9 '// Repeat Horizontal Line.
                ' Cases 9 and 10 share this layout, with retLinesW carrying the repeat count and
                ' retVarR the increment.
                DMF_ReadCmd_LineHRep(fieldData, fieldDataLen, retVarX, retVarY, retLinesW, retVarR)
                fieldType = fieldType
                retInfo = "LineLength=" & retVarX & "  LineWidth=" & retVarY & "  RepeatCount=" & retLinesW & "  RepeatInc=" & retVarR
            Case 10 '// Repeat Vertical Line.
                DMF_ReadCmd_LineVRep(fieldData, fieldDataLen, retVarX, retVarY, retLinesW, retVarR)
                fieldType = fieldType
                retInfo = "LineLength=" & retVarX & "  LineWidth=" & retVarY & "  RepeatCount=" & retLinesW & "  RepeatInc=" & retVarR
            Case 11 '// Repeat Draw Box Table.
                ' Cases 11 and 13 call the same reader and use the same label layout.
                DMF_ReadCmd_DrawBoxTbl(fieldData, fieldDataLen, retVarX, retVarY, retVarR, retLinesW)
                fieldType = fieldType
                retInfo = "Height=" & retVarX & "  Length=" & retVarY & "  LineWidth=" & retVarR & "  FillPattern=" & retLinesW
            Case 12 '// Set and keep a Font.
                DMF_ReadCmd_SetFont(fieldData, fieldDataLen, retTxt)
                fieldType = fieldType
                retInfo = retTxt
            Case 13 '// Draw Box.
                DMF_ReadCmd_DrawBoxTbl(fieldData, fieldDataLen, retVarX, retVarY, retVarR, retLinesW)   '// Draw box with optional table information.
                fieldType = fieldType
                retInfo = "Height=" & retVarX & "  Length=" & retVarY & "  LineWidth=" & retVarR & "  FillPattern=" & retLinesW
            Case 14 '// Draw a Single Vertical Line.
                DMF_ReadCmd_LineV(fieldData, fieldDataLen, retVarX, retVarY)
                fieldType = fieldType
                retInfo = "LineLength=" & retVarX & "  LineWidth=" & retVarY
            Case 15 '// Set Colour.
                DMF_ReadCmd_SetColor(fieldData, fieldDataLen, retObjLock, retTxt)
                fieldType = fieldType
                retInfo = "ColorOn=" & retObjLock & "  Info=" & retTxt
            Case 16 '// Set Rotation.
                DMF_ReadCmd_SetRotation(fieldData, fieldDataLen, retLinesW, retFlagVars)
                fieldType = fieldType
                ' retLinesW and retFlagVars carry the two rotation values here.
                retInfo = "Xrot=" & retLinesW & "  Yrot=" & retFlagVars
            Case 17 '// No Operation.
                fieldType = fieldType
                retInfo = ""
            Case 18 '// Close down or up.
                DMF_ReadCmd_CloseUpDown(fieldData, fieldDataLen, retCloseDown, retPlainText, retTxt)
                ' Boolean values are concatenated as "True" or "False".
                retInfo = "CloseDown=" & retCloseDown & "  PlainText=" & retPlainText & " Text=" & retTxt
                fieldType = fieldType
            Case 20
                ' The labels follow the order in which the four values are passed, so retLinesW is
                ' printed as FlagVars, retFlagVars as FlagKeepPars and retFlagKeepPars as
                ' FlagBorderShading.
                DMF_ReadCmd_ParagraphInfo(fieldData, fieldDataLen, retLinesW, retFlagVars, retFlagKeepPars, retVarX)    '// Paragraph Information.
                fieldType = fieldType
                retInfo = "FlagVars=" & retLinesW & "  FlagKeepPars=" & retFlagVars & "  FlagBorderShading=" & retFlagKeepPars & "  EstHeight=" & retVarX
            Case 19
                ' retLinesW holds the miscellaneous subtype. Only subtypes 1, 2 and 4 call a
                ' further reader, and their retVarX result is not added to the text. A subtype
                ' outside 1 to 10 matches no branch and leaves the result empty.
                DMF_ReadCmd_Misc_GetMiscType(fieldData, fieldDataLen, retLinesW)   '// Get Miscellaneous Type.
                If retLinesW = 1 Then
                    DMF_ReadCmd_Misc_HeightForLoadGraphic(fieldData, fieldDataLen, retVarX)  '// Height for loading image (before next image is loaded).
                    fieldType = fieldType
                    retInfo = "Type='Height For Graphic'"
                ElseIf retLinesW = 2 Then
                    DMF_ReadCmd_Misc_TableStartY(fieldData, fieldDataLen, retVarX)   '// Table Starting Y and Height.
                    fieldType = fieldType
                    retInfo = "Type='Table Start'"
                ElseIf retLinesW = 3 Then
                    fieldType = fieldType
                    retInfo = "Type='Table Line Start'"
                ElseIf retLinesW = 4 Then '// Table Cell Start.
                    DMF_ReadCmd_Misc_TableStartCell(fieldData, fieldDataLen, retVarX)
                    fieldType = fieldType
                    retInfo = "Type='Table Cell Start'"
                ElseIf retLinesW = 5 Then '// Table Line End.
                    fieldType = fieldType
                    retInfo = "Type='Table Line End'"
                ElseIf retLinesW = 6 Then '// Table Vertical Lines.
                    fieldType = fieldType
                    retInfo = "Type='Table V Lines'"
                ElseIf retLinesW = 7 Then '// Table Reset.
                    fieldType = fieldType
                    retInfo = "Type='Table Reset'"
                ElseIf retLinesW = 8 Then
                    fieldType = fieldType
                    retInfo = "Type='Table End'"
                ElseIf retLinesW = 9 Then '// Start Frame.
                    fieldType = fieldType
                    retInfo = "Type='Frame Start'"
                ElseIf retLinesW = 10 Then '// End Frame.
                    fieldType = fieldType
                    retInfo = "Type='Frame End'"
                End If
            Case Else                   '// Case Else for Cmd Headers.
                ' Every type code not handled above ends here, including negative codes and codes
                ' above 20. retLinesW becomes the page count.
                DMF_ReadCmd_HEADER(fieldData, fieldDataLen, retLinesW, pageOffsets, pageLengths)      '// DMF Header.
                retInfo = "NumPages=" & retLinesW & "  Offsets="
                ' Indices 0 to NumPages-1 are read, so after the reader returns, both arrays must
                ' hold at least that many entries.
                For i = 0 To retLinesW - 1
                    retInfo = retInfo & pageOffsets(i) & ","
                Next
                ' Each value is appended with a trailing comma, which is removed here. For
                ' example, offsets 0 and 4096 give "Offsets=0,4096," and this becomes
                ' "Offsets=0,4096". With zero pages, the loop adds nothing and the text ends in
                ' "=", so nothing is removed.
                If Right(retInfo, 1) = "," Then
                    retInfo = Left(retInfo, Len(retInfo) - 1)
                End If
                retInfo = retInfo & "  Lengths="
                For i = 0 To retLinesW - 1
                    retInfo = retInfo & pageLengths(i) & ","
                Next
                ' The same trailing-comma removal is applied to the Lengths list.
                If Right(retInfo, 1) = "," Then
                    retInfo = Left(retInfo, Len(retInfo) - 1)
                End If
        End Select

        ' Null characters, for example padding in fixed-length text, become spaces. Trim then
        ' removes only the leading and trailing ones, so "AB" followed by two nulls returns "AB".
        Return Trim(Replace(retInfo, Chr(0), " "))

    End Function

End Module
