' Turns one field of the current AFP or PCL file, located by its byte offset, into multi-line
' readable text for display. Every function reads through the module state AFPexp_FileName and
' AFPexp_FileNumber, which are read here but never set, so callers must point them at the open
' file first. Each function first reads the field or command header to learn its length, then
' loads the raw bytes and hands them to parsers in modAFP or modPCL. Finally it formats the parsed
' values as label and value text. The GOCA function walks a buffer of drawing orders one at a
' time, choosing a decoder by order code and advancing by each order's own length. The PCL UDSS
' functions convert a whole command's bytes to a string before parsing.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Reflection


#End Region

Partial Module modAFPexplorer

#Region "Subs and Functions"

#Region "Expand data"

#Region "Print/display expanded info"


    ''' <summary>
    ''' Builds one text line per drawing order in the field at afpFieldOffset. Each line starts with
    ''' the explanation text from GOCA_GetOrderExplanation and a colon. For recognised codes, four
    ''' spaces and the decoded operands follow, in most cases. A code with no matching case still
    ''' gets its label and a line break, so the text shows every order the walk passes.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_GAD(afpFieldOffset As Long) As String

        Dim text_Expanded = ""
        ' Scratch string for the point-list cases. Each of those cases resets it to empty before
        ' building its list, so nothing carries over from an earlier order.
        Dim text_ExpandedOrderBlocks As String = ""

        Dim sb_fieldText As New StringBuilder

        Dim fieldType As Integer
        Dim fieldLength As Integer
        Dim orderCode As Integer
        ' These integers are shared output slots. Each decoder writes into whichever ones it
        ' needs, so their meaning changes per case. For example, xPosition2 is a point count for
        ' &HC5 and &HC1 but the second size value for &HD1.
        Dim xPosition1, yPosition1, xPosition2, yPosition2, ROUNDINGxy1, ROUNDINGxy2 As Integer
        ' Besides their own flags, chained and prolog are reused by the &H68 case to carry the
        ' boundary and fill-rule flags.
        Dim chained, prolog, append As Boolean
        ' Doubles reused for the arc multiplier and angles. They also carry the two &H33 values
        ' and the &H11 value.
        Dim multiplier, startAngle, sweepAngle As Double
        Dim isOrderKnown As Boolean
        Dim endpoints As Integer
        Dim fieldCount As Integer

        ' Must run before the ReDim because it supplies fieldLength, which sizes the order buffer
        ' and later bounds the order walk.
        modAFP.AFPfile_ReadField(AFPexp_FileName, afpFieldOffset, fieldType, fieldLength, AFPexp_FileNumber, False)

        Dim byte_Orders() As Byte
        Dim fieldOrderLength As Integer

        ' One slot per field byte, indices 0 to fieldLength - 1.
        ReDim byte_Orders(fieldLength - 1)
        FileNum_Binary_GetBytes(AFPexp_FileNumber, afpFieldOffset, -1, byte_Orders)

        Dim orderText As String = ""

        Dim offset_Order As Integer = 9
        If byte_Orders(3) <> &HD3 Then
            offset_Order = 8
        End If

        ' One-element placeholders for the X and Y coordinate lists. The point-list decoders fill
        ' them, and the display loops index both from 0 to count - 1 in step, so entry n of each
        ' array forms point n + 1.
        Dim byte_Orders_ORDR(0) As Integer
        Dim byte_Orders_ORDY(0) As Integer

        ' Receives the raw bytes of an &H92 order. Their count comes back separately in
        ' xPosition1.
        Dim imageDataBytes(0) As Byte

        Dim textTemp As String = ""
        ' Passes the same buffer, length and fieldCount to AFP_GetBlockOfFields_Bytes before the
        ' walk. The walk then starts at index 0 of byte_Orders.
        modAFP.AFP_GetBlockOfFields_Bytes("", afpFieldOffset, byte_Orders, fieldLength, 0, fieldCount, AFPexp_FileNumber)
        offset_Order = 0

        ' Do...Loop While tests its condition after the body, so the order at index 0 is decoded
        ' before offset_Order is compared with fieldLength. Each pass reads the code and length of
        ' the order at offset_Order, labels it, decodes its operands and then advances by that
        ' length. Only an accurate fieldOrderLength keeps the next pass aligned on the next
        ' order's first byte.
        Do
            modAFP.AFPfield_ReadGOCAorder_Bytes(byte_Orders, offset_Order, orderCode, fieldOrderLength)

            ' The label in orderText is appended whatever value is returned into isOrderKnown.
            isOrderKnown = modAFP.GOCA_GetOrderExplanation(orderCode, "", orderText)
            sb_fieldText.Append(orderText & ":")

            Select Case orderCode
                ' GOCA_GetBSGinfo_Bytes returns a name and three flags. NUL characters are removed
                ' and surrounding blanks trimmed from the name before display.
                Case &H70
                    modAFP.GOCA_GetBSGinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, textTemp, chained, prolog, append)
                    textTemp = Trim(Replace(textTemp, vbNullChar, ""))
                    sb_fieldText.Append(Space(4) & textTemp & "  Chained=" & chained & "  Prolog=" & prolog & "  Append=" & append)
                ' Here chained holds the boundary flag and prolog holds the fill rule: True prints
                ' NonZeroWinding and False prints Alternate.
                Case &H68
                    modAFP.GOCA_GetBARinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, chained, prolog)
                    sb_fieldText.Append(Space(4) & "DrawBoundary=" & chained)
                    If prolog = True Then
                        sb_fieldText.Append(" FillRule=NonZeroWinding")
                    Else
                        sb_fieldText.Append(" FillRule=Alternate")
                    End If

                ' Position comes back in the first pair and size in the second pair. The size
                ' prints joined by x, so 100 and 50 give Size=100x50.
                Case &HD1
                    modAFP.GOCA_GetBIMGinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2, yPosition2)

                    sb_fieldText.Append(Space(4) & "XYpos=" & xPosition1 & ", " & yPosition1 & "  Size=" & xPosition2 & "x" & yPosition2)
                Case &H91
                    modAFP.GOCA_GetCBIMGinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1)

                    sb_fieldText.Append(Space(4) & "Size=" & xPosition1 & "x" & yPosition1)

                Case &HC0
                    modAFP.GOCA_GetBOXinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2, yPosition2, ROUNDINGxy1, ROUNDINGxy2)

                    sb_fieldText.Append(Space(4) & "XYpos1=" & xPosition1 & ", " & yPosition1 & "  XYpos2=" & xPosition2 & ", " & yPosition2 & "  RoundingXY=" & ROUNDINGxy1 & ", " & ROUNDINGxy2)

                ' GOCA_GetCBOXinfo_Bytes fills four integers. Only two labels are printed: the
                ' first pair under XYpos2 and the second pair under RoundingXY.
                Case &H80

                    modAFP.GOCA_GetCBOXinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2, yPosition2)

                    sb_fieldText.Append(Space(4) & "XYpos2=" & xPosition1 & ", " & yPosition1 & "  RoundingXY=" & xPosition2 & ", " & yPosition2)

                Case &HC3

                    ' The position and text come back together. The text is appended without the
                    ' NUL stripping applied in the &H70 case.
                    modAFP.GOCA_GetCHSTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, textTemp)

                    sb_fieldText.Append(Space(4) & "XYpos=" & xPosition1 & ", " & yPosition1 & "  Text=" & textTemp)

                Case &H83

                    modAFP.GOCA_GetCCHSTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, textTemp)

                    sb_fieldText.Append(Space(4) & "Text=" & textTemp)

                Case &H1
                    modAFP.GOCA_GetCOMTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, textTemp)
                    sb_fieldText.Append(Space(4) & "Text=" & textTemp)

                Case &H60
                Case &H93
                Case &H3E
                Case &HC5
                    ' xPosition1 and yPosition1 are the start point, and xPosition2 is the number
                    ' of points in the two coordinate arrays. The loop numbers points from 1 with
                    ' two spaces between them, and Trim drops the trailing pair. So points (10,20)
                    ' and (30,40) print as EndPointsXY=(1=10,20  2=30,40), and a count of 0 prints
                    ' EndPointsXY=().
                    modAFP.GOCA_GetFLTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, byte_Orders_ORDR, byte_Orders_ORDY, xPosition2)
                    sb_fieldText.Append(Space(4) & "StartXY=" & xPosition1 & ", " & yPosition1 & "  EndPointsXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition2 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & "=" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & "  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")

                Case &H85

                    ' Same list format as &HC5, but there is no start pair and the count comes
                    ' back in xPosition1.
                    modAFP.GOCA_GetCFLTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, byte_Orders_ORDR, byte_Orders_ORDY, xPosition1)

                    sb_fieldText.Append(Space(4) & "EndPointsXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition1 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & "=" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & "  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")

                Case &HC7

                    ' The multiplier's integer and fractional parts are printed as two separate
                    ' integers; they are not combined into one number here.
                    modAFP.GOCA_GetFARCinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2, yPosition2)

                    sb_fieldText.Append(Space(4) & "CenterXY=" & xPosition1 & ", " & yPosition1 & "  MultINT=" & xPosition2 & "  MultFRAC=" & yPosition2)

                Case &H87

                    ' Only the two multiplier parts are decoded, into xPosition2 and yPosition2,
                    ' with no centre point.
                    modAFP.GOCA_GetCFARCinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition2, yPosition2)

                    sb_fieldText.Append(Space(4) & "MultINT=" & xPosition2 & "  MultFRAC=" & yPosition2)

                Case &H92
                    ' GOCA_GetIMDinfo_Bytes fills imageDataBytes and returns its byte count. The
                    ' output line is a hex dump of those bytes.
                    modAFP.GOCA_GetIMDinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, imageDataBytes, xPosition1)

                    sb_fieldText.Append(Space(4))
                    ' Here xPosition1 is the number of image data bytes returned in
                    ' imageDataBytes, and each byte is written as two hex digits followed by a
                    ' space.
                    For endpoints = 0 To xPosition1 - 1
                        textTemp = Hex(imageDataBytes(endpoints))

                        ' Hex gives no leading zero, so values below &H10 are padded: 5 becomes 05
                        ' while 171 stays AB. Every byte is followed by a space, so the line ends
                        ' with one.
                        If imageDataBytes(endpoints) < &H10 Then textTemp = "0" & textTemp
                        sb_fieldText.Append(textTemp & " ")
                    Next

                Case &HC1

                    ' Same start-plus-list layout as the &HC5 case, with the point count in
                    ' xPosition2.
                    modAFP.GOCA_GetLINEinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, byte_Orders_ORDR, byte_Orders_ORDY, xPosition2)
                    sb_fieldText.Append(Space(4) & "StartXY=" & xPosition1 & ", " & yPosition1 & "  EndPointsXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition2 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & "=" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & "  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")

                Case &H81
                    ' Unlike most list cases, each point is written as n:(x,y). So (10,20) and
                    ' (30,40) give EndPointsXY=(1:(10,20)  2:(30,40)).
                    modAFP.GOCA_GetCLINEinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, byte_Orders_ORDR, byte_Orders_ORDY, xPosition1)

                    sb_fieldText.Append(Space(4) & "EndPointsXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition1 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & ":(" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & ")  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")

                Case &HC2
                    ' There is no start pair here: every listed point is a marker position, and
                    ' the count is in xPosition1.
                    modAFP.GOCA_GetMRKinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, byte_Orders_ORDR, byte_Orders_ORDY, xPosition1)
                    sb_fieldText.Append(Space(4) & "MarkersXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition1 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & "=" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & "  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")


                Case &H82
                    ' Produces the same MarkersXY output as &HC2, but from GOCA_GetCMRKinfo_Bytes.
                    modAFP.GOCA_GetCMRKinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, byte_Orders_ORDR, byte_Orders_ORDY, xPosition1)
                    sb_fieldText.Append(Space(4) & "MarkersXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition1 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & "=" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & "  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")


                Case &H0
                Case &HE3

                    ' Returns start, centre, multiplier and two angles. Each angle is printed with
                    ' two decimals and an apostrophe after it, so 90 prints as 90.00' and 45.5 as
                    ' 45.50'.
                    modAFP.GOCA_GetPARCinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2, yPosition2, multiplier, startAngle, sweepAngle)

                    sb_fieldText.Append(Space(4) & "StartXY=" & xPosition1 & ", " & yPosition1 & "  CenterXY=" & xPosition2 & ", " & yPosition2 & "  Multiplier=" & multiplier & "  StartAngle=" & Format(startAngle, "#0.00") & "'  SweepAngle=" & Format(sweepAngle, "#0.00") & "'")
                Case &HA3

                    ' Variant without a start pair: only centre, multiplier and the two angles are
                    ' decoded.
                    modAFP.GOCA_GetCPARCinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, multiplier, startAngle, sweepAngle)
                    sb_fieldText.Append(Space(4) & "CenterXY=" & xPosition1 & ", " & yPosition1 & "  Multiplier=" & multiplier & "  StartAngle=" & Format(startAngle, "#0.00") & "'  SweepAngle=" & Format(sweepAngle, "#0.00") & "'")
                Case &HE1
                    ' The arrays hold offsets rather than absolute points, printed under
                    ' EndPointOffsetsXY in the n=x,y form. The count is in xPosition2.
                    modAFP.GOCA_GetRLINEinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, byte_Orders_ORDR, byte_Orders_ORDY, xPosition2)
                    sb_fieldText.Append(Space(4) & "StartXY=" & xPosition1 & ", " & yPosition1 & "  EndPointOffsetsXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition2 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & "=" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & "  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")
                Case &HA1
                    ' Uses the n:(x,y) form like &H81, with the count in xPosition1.
                    modAFP.GOCA_GetCRLINEinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, byte_Orders_ORDR, byte_Orders_ORDY, xPosition1)
                    sb_fieldText.Append(Space(4) & "EndPointOffsetsXY=(")
                    text_ExpandedOrderBlocks = ""
                    For endpoints = 0 To xPosition1 - 1
                        text_ExpandedOrderBlocks = text_ExpandedOrderBlocks & (endpoints + 1) & ":(" & byte_Orders_ORDR(endpoints) & "," & byte_Orders_ORDY(endpoints) & ")  "
                    Next
                    text_ExpandedOrderBlocks = Trim(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(text_ExpandedOrderBlocks)
                    sb_fieldText.Append(")")

                Case &H4
                Case &H22
                    modAFP.GOCA_GetSAPinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2, yPosition2)

                    ' The pairs are printed crossed. Major takes xPosition1 with yPosition2, and
                    ' minor takes yPosition1 with xPosition2.
                    sb_fieldText.Append(Space(4) & "EndPointXYmajor=" & xPosition1 & ", " & yPosition2 & "  EndPointXYminor=" & yPosition1 & ", " & xPosition2)

                Case &HD
                Case &H34

                    ' The two integers are printed as a bare comma-separated pair with no label.
                    modAFP.GOCA_GetSCAinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1)

                    sb_fieldText.Append(Space(4) & xPosition1 & ", " & yPosition1)

                Case &H33
                    ' The two values come back as doubles in the multiplier and startAngle slots
                    ' and print joined by x, e.g. 12x10.
                    modAFP.GOCA_GetSCCinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, multiplier, startAngle)
                    sb_fieldText.Append(Space(4) & multiplier & "x" & startAngle)

                Case &H3A
                    modAFP.GOCA_GetSCDinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    ' The numeric code is printed, followed by its name in parentheses from
                    ' AFP_GetGOCAdirectionCodeString.
                    textTemp = modAFP.AFP_GetGOCAdirectionCodeString(xPosition1)
                    sb_fieldText.Append(Space(4) & xPosition1 & "  (" & textTemp & ")")

                Case &H39
                Case &H38
                    modAFP.GOCA_GetSCSinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)

                    sb_fieldText.Append(Space(4) & xPosition1)
                Case &H35

                    ' Two integers printed as x:y with no label.
                    modAFP.GOCA_GetSCHinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1)

                    sb_fieldText.Append(Space(4) & xPosition1 & ":" & yPosition1)
                Case &HA
                    ' GOCA_GetSCOLinfo_Bytes returns both the code and its text, so no separate
                    ' name lookup is made, unlike &H26.
                    modAFP.GOCA_GetSCOLinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, textTemp)

                    sb_fieldText.Append(Space(4) & xPosition1 & "  (" & textTemp & ")")
                Case &H21

                    modAFP.GOCA_GetSCPinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1)

                    sb_fieldText.Append(Space(4) & xPosition1 & ", " & yPosition1)

                Case &H26

                    modAFP.GOCA_GetSECOLinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    ' The colour name from AFP_ColorCode2ColorName follows the number in
                    ' parentheses.
                    textTemp = modAFP.AFP_ColorCode2ColorName(xPosition1)
                    sb_fieldText.Append(Space(4) & xPosition1 & "  (" & textTemp & ")")

                Case &H11
                    ' The double is printed with default conversion, not a fixed decimal format.
                    modAFP.GOCA_GetSFLWinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, multiplier)
                    sb_fieldText.Append(Space(4) & multiplier)
                Case &H18
                    modAFP.GOCA_GetSLTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    ' Only the name from AFP_GetGOCALineTypeCodeString is printed, not the numeric
                    ' code; &H29 and &H28 follow the same pattern with their own lookups.
                    textTemp = modAFP.AFP_GetGOCALineTypeCodeString(xPosition1)

                    sb_fieldText.Append(Space(4) & textTemp)

                Case &H19
                    modAFP.GOCA_GetSLWinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    sb_fieldText.Append(Space(4) & xPosition1)

                Case &H37
                    modAFP.GOCA_GetSMCinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1)
                    sb_fieldText.Append(Space(4) & xPosition1 & "x" & yPosition1)
                Case &H3B
                Case &H3C
                Case &H29
                    modAFP.GOCA_GetSMTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    textTemp = modAFP.AFP_GetGOCAmarkerTypeCodeString(xPosition1)

                    sb_fieldText.Append(Space(4) & textTemp)

                Case &HC

                Case &H8

                Case &H28

                    modAFP.GOCA_GetSPTinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    textTemp = modAFP.AFP_GetGOCApatternTypeCodeString(xPosition1)

                    sb_fieldText.Append(Space(4) & textTemp)
                Case &HB2

                    ' The three integers are printed as the components after RGB=.
                    modAFP.GOCA_GetSPCOLinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1, yPosition1, xPosition2)
                    sb_fieldText.Append(Space(4) & "RGB=" & xPosition1 & ", " & yPosition1 & ", " & xPosition2)


                Case &HE5
                Case &HA5
                Case &H1A
                    ' This case and &H1B append the mapped name directly, without the four-space
                    ' indent, so the text follows the colon immediately.
                    modAFP.GOCA_GetSLEinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    sb_fieldText.Append(modAFP.AFP_GetGOCAlineEndTypeCodeString(xPosition1))
                Case &H1B
                    modAFP.GOCA_GetSLJinfo_Bytes(byte_Orders, offset_Order, fieldOrderLength, xPosition1)
                    sb_fieldText.Append(modAFP.AFP_GetGOCAlineJoinTypeCodeString(xPosition1))

            End Select
            ' Ends the line for this order whichever case ran, including codes with no decoding.
            sb_fieldText.Append(vbNewLine)
            ' Moves to the next order. The loop stops once the offset reaches or passes
            ' fieldLength.
            offset_Order += fieldOrderLength

        Loop While offset_Order < fieldLength

        text_Expanded = sb_fieldText.ToString()

        Return text_Expanded

    End Function



    ''' <summary>
    ''' Reads the PCL command at pclFieldOffset to learn its length and loads that many bytes. It
    ''' then converts them to one string and splits it into s_Commands with GL2_SeparateCommands. It
    ''' returns the contents of sb_Expanded.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_PCL_GL2(pclFieldOffset As Long) As String

        Dim sb_Expanded As New StringBuilder
        Dim text_Bytes As String = ""
        Dim fieldLength As Integer

        ' Must run first, because the fieldLength it returns sets the upper bound of byte_Data.
        modPCL.PCLfile_ReadCommand(AFPexp_FileName, pclFieldOffset, "", fieldLength, text_Bytes, AFPexp_FileNumber)

        Dim s_Commands(0) As String
        Dim text_Data As String = ""

        Dim byte_Data(fieldLength - 1) As Byte

        FileNum_Binary_GetBytes(AFPexp_FileNumber, pclFieldOffset, fieldLength, byte_Data)
        ' Converts all bytes, from index 0 for the full array length, into one string for the GL2
        ' splitter.
        text_Data = ArrayB_GetString(byte_Data, 0, byte_Data.Length)
        modPCL.GL2_SeparateCommands(text_Data, s_Commands, 3)

        Dim i_Index As Integer

        For i_Index = 0 To s_Commands.Length - 1

        Next

        Return sb_Expanded.ToString()

    End Function

    ''' <summary>
    ''' Output always starts with the Format and Continuation lines. The descriptor fields follow
    ''' only when continuation is 0; otherwise only the bitmap byte count follows. Unlike the font
    ''' header output, the last line has no trailing line break.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_PCL_UDSS_CharData(pclFieldOffset As Long) As String
        'This sub is for the individual parsing of the PCLXL UDSS Character Data
        'The selected field must be the beginning portion of the Character Definition
        'For multiple portion Character Definitions combine these portions before using this sub.

        Dim text_Expanded As String = ""

        'First read the Command Header block
        Dim text_Bytes As String = ""
        modPCL.PCLfile_ReadCommand(AFPexp_FileName, pclFieldOffset, "", 0, text_Bytes, AFPexp_FileNumber)

        Dim format_value As Integer
        Dim continuation As Integer

        ' Character Data Block
        Dim descriptorSize, classValue, orientation, xOffset, yOffset, cellWidth, cellHeight As Integer
        Dim deltaX As Double
        '
        ' bitmap character data
        Dim bytes_BitmapData(0) As Byte

        'Next read the Block Data fields

        Dim text_Data_Full As String

        Dim current_prologic As String = ""
        Dim extendedLength As Integer
        Dim bytes_data_full() As Byte

        ReDim bytes_data_full(0)
        ' The array returned by PCLfile_ReadCommandExtendedBytes replaces the one-element array
        ' from the ReDim, and it is converted to a string over its full length.
        bytes_data_full = modPCL.PCLfile_ReadCommandExtendedBytes(AFPexp_FileName, pclFieldOffset, extendedLength, AFPexp_FileNumber)
        text_Data_Full = ArrayB_GetString(bytes_data_full, 0, bytes_data_full.Length)

        ' Every parsed value, including the bitmap bytes, comes back through this argument list.
        ' No other code in this function inspects text_Data_Full.
        modPCL.PCL_GetFieldInfo_UDSS_CharData(text_Data_Full, format_value, continuation, _
                                              descriptorSize, classValue, orientation, xOffset, yOffset, cellWidth, cellHeight, deltaX, bytes_BitmapData)

        text_Expanded = "Format = " & format_value & vbNewLine & "Continuation = " & continuation & vbNewLine

        Dim text_Description_Class As String = ""
        ' Both descriptions are looked up before the continuation test but appear only in the
        ' continuation = 0 branch.
        modPCL.PCL_GetDescription_CharacterEncodingClass(classValue, text_Description_Class)
        '
        Dim text_Description_Orientation As String = ""
        modPCL.PCL_GetDescription_CharacterOrientation(orientation, text_Description_Orientation)

        ' A continuation value of 0 selects the full descriptor listing, and any other value
        ' prints only the byte count. For example, continuation 1 with 40 bitmap bytes gives the
        ' Format line, Continuation = 1 and # Data Bytes = 40.
        If continuation = 0 Then

            text_Expanded = text_Expanded & _
                "Descriptor Size = " & descriptorSize & vbNewLine & _
                "Class = " & classValue & " (" & text_Description_Class & ")" & vbNewLine & _
                "Orientation = " & orientation & " (" & text_Description_Orientation & ")" & vbNewLine & _
                "xOffset = " & xOffset & vbNewLine & _
                "yOffset = " & yOffset & vbNewLine & _
                "Width = " & cellWidth & vbNewLine & _
                "Height = " & cellHeight & vbNewLine & _
                "DeltaX = " & Format(deltaX, "#0.00") & vbNewLine & _
                "# Data Bytes = " & bytes_BitmapData.Length
        Else
            text_Expanded = text_Expanded & "# Data Bytes = " & bytes_BitmapData.Length
        End If

        Return text_Expanded

    End Function
    ''' <summary>
    ''' Lists the font header fields one per line, starting with the font name, with every line
    ''' ending in a line break. Pitch, txHeight and txWidth use two decimals, so 10 prints as 10.00.
    ''' </summary>
    Public Function AFPexp_GetExpandedData_PCL_UDSS_Descrip(pclFieldOffset As Long) As String
        'This sub is for the individual parsing of the PCLXL UDSS Font Header
        'The selected field must be the beginning portion of the Font Header
        'For multiple portion Font Headers combine these portions before using this sub.

        'First read the Command Header block
        Dim text_Bytes As String = ""
        modPCL.PCLfile_ReadCommand(AFPexp_FileName, pclFieldOffset, "", 0, text_Bytes, AFPexp_FileNumber)

        ' Font Header Block
        Dim descriptorFormat, fontType, baseLine, cellWidth, cellHeight, orientation, spacing, symbolSet As Integer, pitch As Double
        Dim fontHeight, xHeight, widthType, style, strokeWeight, typeface, underlinePosition, underlineThickness As Integer
        Dim textHeight, textWidth As Double
        Dim firstCode, lastCode, scaleFactor As Integer

        Dim text_Data_Full As String

        Dim fontName As String = ""
        Dim extendedLength As Integer
        Dim bytes_data_full() As Byte

        ReDim bytes_data_full(0)
        ' The returned array replaces the one-element placeholder from the ReDim and is converted
        ' to a string over its full length.
        bytes_data_full = modPCL.PCLfile_ReadCommandExtendedBytes(AFPexp_FileName, pclFieldOffset, extendedLength, AFPexp_FileNumber)
        text_Data_Full = ArrayB_GetString(bytes_data_full, 0, bytes_data_full.Length)

        ' A literal 0 is passed between lastCode and fontName; every other argument receives a
        ' parsed value.
        modPCL.PCL_GetFieldInfo_UDSS_Descript(text_Data_Full, descriptorFormat, fontType, _
                                              baseLine, cellWidth, cellHeight, orientation, spacing, symbolSet, _
                                              pitch, fontHeight, xHeight, widthType, style, strokeWeight, _
                                              typeface, underlinePosition, underlineThickness, textHeight, textWidth, _
                                              firstCode, lastCode, 0, fontName, scaleFactor)

        ' Some labels differ from the variable names: textHeight prints as txHeight and
        ' underlineThickness as UnderLine Width.
        Dim text_Expanded = "Font Name = " & fontName & vbNewLine & _
            "Header Format = " & descriptorFormat & vbNewLine & _
            "FontType = " & fontType & vbNewLine & _
            "BaseLine Pos = " & baseLine & vbNewLine & _
            "Cell Width = " & cellWidth & vbNewLine & _
            "Cell Height = " & cellHeight & vbNewLine & _
            "Orientation = " & orientation & vbNewLine & _
            "Spacing = " & spacing & vbNewLine & _
            "Symbol Set = " & symbolSet & vbNewLine & _
            "Pitch = " & Format(pitch, "#0.00") & vbNewLine & _
            "Font Height = " & fontHeight & vbNewLine & _
            "xHeight = " & xHeight & vbNewLine & _
            "Width Type = " & widthType & vbNewLine & _
            "Style = " & style & vbNewLine & _
            "Stroke Weight = " & strokeWeight & vbNewLine & _
            "TypeFace = " & typeface & vbNewLine & _
            "UnderLine Pos = " & underlinePosition & vbNewLine & _
            "UnderLine Width = " & underlineThickness & vbNewLine & _
            "txHeight = " & Format(textHeight, "#0.00") & vbNewLine & _
            "txWidth = " & Format(textWidth, "#0.00") & vbNewLine & _
            "First Char = " & firstCode & vbNewLine & _
            "Last Char = " & lastCode & vbNewLine & _
            "Scale Factor = " & scaleFactor & vbNewLine

        Return text_Expanded

    End Function

#End Region

#End Region

#End Region

#Region "AFP dataset file variables - For Access via FileNumber"

#End Region


End Module
