' Renders grouped bar charts into bitmaps and passes them to stream or file writers. Each Stream
' or File wrapper calls one hDC_BuildGraph_* routine to get a bitmap handle. It hands that handle
' to hDC_SaveToStream or hDC_SaveToFile, returns the save result, and then destroys the handle.
' The gradient and 3D builders share one layout: they measure the labels to size a framed plot
' area, draw the vertical-axis labels and grid lines, and draw one bar per value. They then
' repaint the frame over the bar ends and write the horizontal labels last. Option Strict Off lets
' integers pass where label text is expected, and lets Double sums narrow to Integer with banker's
' rounding.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Drawing.Imaging

Partial Module modDC

    ''' <summary>
    ''' Draws the 3D bar chart, encodes it into imgIOstream in imgFormat, and returns the boolean
    ''' from hDC_SaveToStream; the builder itself reports no status, so the save result is the only
    ''' success signal.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph_3D(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByRef imgIOstream As IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_BarGraph_3D(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphStream_BarGraph_3D = hDC_SaveToStream(hBmp, imgIOstream, imgFormat, 0, 0)
        ' The handle is destroyed only after the save call has returned, because the saver reads
        ' from it; it is released whether the save succeeded or not.
        hDC_Destroy(hBmp)

    End Function

    Public Function hDC_BuildGraphStream_BarGraph_Gradient(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByRef imgIOstream As IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_BarGraph_Gradient(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphStream_BarGraph_Gradient = hDC_SaveToStream(hBmp, imgIOstream, imgFormat, 0, 0)
        hDC_Destroy(hBmp)

    End Function

    ''' <summary>
    ''' Same build, save and destroy order as the other stream wrappers; only the builder called
    ''' differs.
    ''' </summary>
    Public Function hDC_BuildGraphStream_DotGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByRef imgIOstream As IO.Stream, ByRef imgFormat As System.Drawing.Imaging.ImageFormat, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_DotGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphStream_DotGraph = hDC_SaveToStream(hBmp, imgIOstream, imgFormat, 0, 0)
        hDC_Destroy(hBmp)

    End Function

    ''' <summary>
    ''' File variant: same sequence, but writes through hDC_SaveToFile to imgFileName and takes no
    ''' image format argument.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphFile_BarGraph = hDC_SaveToFile(hBmp, imgFileName, 0, 0)
        hDC_Destroy(hBmp)

    End Function

    Public Function hDC_BuildGraphFile_BarGraph_3D(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_BarGraph_3D(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphFile_BarGraph_3D = hDC_SaveToFile(hBmp, imgFileName, 0, 0)
        hDC_Destroy(hBmp)

    End Function

    Public Function hDC_BuildGraphFile_DotGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_DotGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphFile_DotGraph = hDC_SaveToFile(hBmp, imgFileName, 0, 0)
        hDC_Destroy(hBmp)

    End Function

    ''' <summary>
    ''' Gradient chart written to a file; the bitmap is destroyed after hDC_SaveToFile returns, as
    ''' in every wrapper here.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph_Gradient(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean

        Dim hBmp As IntPtr
        hBmp = hDC_BuildGraph_BarGraph_Gradient(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        hDC_BuildGraphFile_BarGraph_Gradient = hDC_SaveToFile(hBmp, imgFileName, 0, 0)
        hDC_Destroy(hBmp)

    End Function

    ''' <summary>
    ''' Builds the gradient bar chart and returns the bitmap handle, which the caller then owns and
    ''' releases with hDC_Destroy, as the wrappers do. valValues is read element by element,
    ''' horzNumValsPerElement values per element. The scale assumes vertValMAX is greater than
    ''' vertValMIN.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph_Gradient(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As IntPtr

        Dim success As Boolean = False

        ' The canvas starts filled with imgBackColor; the erase rectangles drawn later use the
        ' same color, so they blend into the background.
        Dim hBmp As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)

        Dim textHeight_Pixels As Integer,
            canHoldHeight_Pixels As Integer,
            canHoldWidth_Pixels As Integer,
            textWidth_MAX As Integer,
            textHeight_MAX As Integer,
            textWidth As Integer,
            textHeight As Integer,
            vertLine_widthMAX As Integer,
            vertLine_heightMAX As Integer,
            horzLine_widthMAX As Integer,
            horzLine_heightMAX As Integer

        textHeight_Pixels = 0
        Dim text_Input As String = "W", fontName_Input As String = labelFont.Name, fontSize_Input As Integer = labelFont.SizeInPoints, isBold_Input As Boolean = labelFont.Bold, isItalic_Input As Boolean = labelFont.Italic, isUnderlined_Input As Boolean = labelFont.Underline, isStrikeout_Input As Boolean = labelFont.Strikeout, retX_Output As Integer, retY_Output As Integer
        TTF_GetTextDimensions(text_Input, fontName_Input, fontSize_Input, isBold_Input, isItalic_Input, isUnderlined_Input, isStrikeout_Input, retX_Output, retY_Output)


        Dim i As Integer

        textWidth_MAX = 0
        textHeight_MAX = 0
        'find pixel height of horizontal text labels
        For i = 0 To numHorzElements - 1
            ' The last two arguments receive the measured width and height. Only the maxima over
            ' all labels are kept, and that height later sets both the top margin and the band
            ' reserved below the frame.
            TTF_GetTextDimensions(horzElementLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            If textWidth > textWidth_MAX Then textWidth_MAX = textWidth
            If textHeight > textHeight_MAX Then textHeight_MAX = textHeight
        Next

        vertLine_widthMAX = 0
        vertLine_heightMAX = 0
        'find pizel width/height of vertical line labels
        For i = 0 To numVertLines - 1
            ' The widest vertical label decides how far the frame is pushed in from the left edge
            ' of the image.
            TTF_GetTextDimensions(vertLineLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            If textWidth > vertLine_widthMAX Then vertLine_widthMAX = textWidth
            If textHeight > vertLine_heightMAX Then vertLine_heightMAX = textHeight
        Next

        ' With no vertical labels supplied, the min and max scale values are measured instead,
        ' because those two numbers are drawn as the axis labels further down; the first call
        ' writes straight into the maxima.
        If numVertLines = 0 Then
            TTF_GetTextDimensions(vertValMIN, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertLine_widthMAX, vertLine_heightMAX)
            TTF_GetTextDimensions(vertValMAX, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)

            If textWidth > vertLine_widthMAX Then vertLine_widthMAX = textWidth
            If textHeight > vertLine_heightMAX Then vertLine_heightMAX = textHeight
        End If

        ' If no horizontal label produced a height (no elements, or labels measuring zero), the
        ' vertical label height is borrowed so the top and bottom margins are still nonzero.
        If textHeight_MAX = 0 Then textHeight_MAX = vertLine_heightMAX
        horzLine_heightMAX = textHeight_MAX

        'use image width percentage for offset from left, allows for font resize
        canHoldWidth_Pixels = CInt(imgWidth_Pixels - vertLine_widthMAX * 1.2)
        ' The frame keeps one text height above it (its top edge sits at y = horzLine_heightMAX)
        ' and one below it for the horizontal labels. Example: a 300 px image with 15 px text
        ' leaves 270.
        canHoldHeight_Pixels = imgHeight_Pixels - textHeight_MAX * 2 '(*2 to leave room at bottom for horizontal labels)

        Dim graphStart_x As Integer,
            graphStart_y As Integer,
            graphSpace_width As Integer,
            graphSpace_height As Integer,
            xPosition As Double, yPosition As Double, yStep As Double,
            numVertElements As Integer

        ' canHoldWidth_Pixels is the frame width in pixels: the image width minus 1.2 times the
        ' widest vertical label. Example: 400 px wide with 50 px labels gives 340, so the frame
        ' starts at x = 60. With a 2 px border, graphStart_x = 62 and graphSpace_width = 336. With
        ' the heights above, graphStart_y = 282 (the last row inside the bottom border) and
        ' graphSpace_height = 266.
        graphStart_x = CInt(imgWidth_Pixels - canHoldWidth_Pixels + graphBorderThickness_Pixels)
        graphStart_y = CInt(canHoldHeight_Pixels - graphBorderThickness_Pixels - 1 + horzLine_heightMAX)
        graphSpace_width = CInt(canHoldWidth_Pixels - graphBorderThickness_Pixels * 2)
        graphSpace_height = CInt(canHoldHeight_Pixels - graphBorderThickness_Pixels * 2)

        Dim graphSet_width As Double,
            graphSet_length As Integer,
            currColor As Integer,
            val As Double,
            currValIndex As Integer

        ' Each element takes horzNumValsPerElement bar slots plus one empty slot as a gap, so the
        ' plot width is split into numHorzElements * (horzNumValsPerElement + 1) equal slots.
        ' Example: 336 px with 4 elements of 2 values gives 336 / 12 = 28 px per bar.
        graphSet_width = CDbl(graphSpace_width) / CDbl((numHorzElements * (horzNumValsPerElement + 1)))
        ' This is the total number of bars drawn; valValues must hold at least this many entries,
        ' ordered by element.
        graphSet_length = CInt(numHorzElements * horzNumValsPerElement)

        ' Vertical labels are right-aligned to the frame's outer left edge, which is one border
        ' thickness left of graphStart_x.
        xPosition = CDbl(graphStart_x - graphBorderThickness_Pixels)
        yPosition = CDbl(graphStart_y)
        ' Sets the spacing so that the first label sits on graphStart_y and the last near the top
        ' edge. Example: 266 px with 5 labels gives 66.5 px steps. With numVertLines = 0 this
        ' divides by -1, but the loop is then skipped and yStep is recomputed below.
        yStep = CDbl((graphSpace_height - 0) / (numVertLines - 1))

        Dim vertGrid_thickness As Integer
        ' Grid lines are half the border thickness, with a minimum of 1 px. CInt rounds half to
        ' even, so a 1 px border gives 0 (clamped to 1), 3 gives 2 and 5 gives 2.
        vertGrid_thickness = CInt(graphBorderThickness_Pixels / 2)
        If vertGrid_thickness < 1 Then vertGrid_thickness = 1

        For i = 0 To numVertLines - 1
            ' Measuring the label with an extra "z" pushes the drawn text one character further
            ' left, which leaves a gap between the label and the frame.
            TTF_GetTextDimensions(vertLineLabels(i) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            hDC_DrawText(hBmp,
                         vertLineLabels(i),
                         CInt(xPosition - textWidth),
                         CInt(yPosition - textHeight / 2),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            ' The bottom and top labels sit on the frame's own edges, so only the interior ones
            ' get a grid line; it spans the inside width, starting one pixel left of graphStart_x.
            If i <> 0 And i <> numVertLines - 1 Then
                hDC_DrawLine(hBmp, graphStart_x - 1, CInt(yPosition), graphStart_x + graphSpace_width - 1, CInt(yPosition), vertGrid_thickness, graphBorderColor)
            End If

            yPosition -= yStep

        Next

        ' Fallback axis when no vertical labels were given: vertValMIN is drawn at the bottom and
        ' vertValMAX one full plot height above it, with no grid lines between.
        If numVertLines = 0 Then
            numVertLines = 2
            yStep = CDbl((graphSpace_height - 0) / (numVertLines - 1))

            TTF_GetTextDimensions(vertValMIN & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            hDC_DrawText(hBmp,
                         vertValMIN,
                         CInt(xPosition - textWidth),
                         CInt(yPosition - textHeight / 2),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            ' yStep is now the whole plot height, so this move puts vertValMAX level with the top
            ' of the plot area.
            yPosition = yPosition - yStep
            TTF_GetTextDimensions(vertValMAX & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            hDC_DrawText(hBmp,
                         vertValMAX,
                         CInt(xPosition - textWidth),
                         CInt(yPosition - textHeight / 2),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            yPosition = yPosition - yStep
        End If

        Dim gradientStart_y As Double
        ' This baseline is where the value zero falls on the scale: graphStart_y plus the plot
        ' height times MIN / (MAX - MIN). With MIN = -50, MAX = 50 and a 266 px plot it is 282 -
        ' 133 = 149. With MIN = 0 it is graphStart_y. With a positive MIN it lies below the frame,
        ' and the bottom erase further down hides the overflow.
        gradientStart_y = CDbl(graphStart_y) + CDbl(graphSpace_height) * CDbl((vertValMIN / (vertValMAX - vertValMIN)))

        ' Bars begin half a slot in from graphStart_x. Together with the trailing gap slot, this
        ' leaves half a slot free at each side of the plot. Example: 62 + 28 / 2 = 76.
        xPosition = graphStart_x + (graphSet_width / 2)
        For i = 0 To graphSet_length - 1

            ' The position within the element picks the color, so each series keeps its color
            ' across elements; valColors needs horzNumValsPerElement entries.
            currValIndex = i Mod horzNumValsPerElement
            currColor = valColors(currValIndex)
            ' This is the offset above the scale minimum; values below vertValMIN give a negative
            ' val and are not drawn.
            val = valValues(i) - vertValMIN

            ' Bar top height above graphStart_y. Example with MIN = -50, MAX = 50, H = 266: a
            ' value of 25 gives 199.5, which CInt rounds to 200, so the top is at y = 82 and the
            ' bar runs down to the baseline at 149. A value of -25 gives 66.5, rounded to 66, so
            ' the bar runs from 149 down to 216.
            yPosition = CInt(val / (vertValMAX - vertValMIN) * graphSpace_height)

            ' Values of exactly zero and values below the minimum produce no bar, but their slot
            ' is still used, so later bars keep their positions.
            If val >= 0 And valValues(i) <> 0 Then

                Dim currColor_BG As Integer
                ' The pale end of the gradient: every channel is raised by 70% of 255 and clamped.
                ' The gradient rectangle then spans from the baseline to the bar top, and from the
                ' slot start to one pixel before the next slot.
                currColor_BG = Color_Long_MakeLighter(currColor, 70)
                'gradient effect fills
                hDC_DrawGradientRect(hBmp, currColor_BG, currColor, False, True, CInt(xPosition), CInt(gradientStart_y), CInt(xPosition + graphSet_width - 1), CInt(graphStart_y - yPosition))
            End If

            ' xPosition stays a Double, so fractional slot widths do not accumulate rounding; only
            ' each rectangle's own edges are rounded with CInt.
            xPosition = xPosition + graphSet_width
            'if the current element's last val is written, also write space between
            'this gives spacing between elements
            If currValIndex = horzNumValsPerElement - 1 Then xPosition = xPosition + graphSet_width

        Next

        'create an effective border (erase top, then draw borders)
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + horzLine_heightMAX, imgBackColor, False)
        ' Top frame edge: border-thickness rows starting at y = horzLine_heightMAX and running to
        ' the image's right edge, which is rows 15 and 16 in the example. The clear drawn just
        ' before it wipes any bar that overshot vertValMAX into the top margin.
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, 0 + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)
        ' Left frame edge: border-thickness columns starting at x = imgWidth - canHoldWidth (60 in
        ' the example), running down to the frame's bottom row canHoldHeight - 1 +
        ' horzLine_heightMAX (284).
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, 0 + horzLine_heightMAX, imgWidth_Pixels - canHoldWidth_Pixels + graphBorderThickness_Pixels - 1, canHoldHeight_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)

        'erase bottom txt above/below line, draw bottom edge
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, canHoldHeight_Pixels - graphBorderThickness_Pixels + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)
        ' The clear before this line runs from here to imgHeight and removes bar parts below the
        ' frame, such as bars whose baseline sits under it when vertValMIN is positive. This edge
        ' then repaints rows 283 and 284 in the example.
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, canHoldHeight_Pixels - graphBorderThickness_Pixels + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, 0 + canHoldHeight_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)

        'draw right edge
        hDC_DrawRect(hBmp, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, 0 + canHoldHeight_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)

        'draw horiz labels
        xPosition = graphStart_x + (graphSet_width / 2)
        ' Horizontal labels have to come after the bottom clear, because that clear covers the
        ' band they occupy. Each label starts at its element's first bar and sits on row
        ' canHoldHeight + horzLine_heightMAX, directly under the frame (285 in the example). x
        ' then advances by one element width, which is horzNumValsPerElement + 1 slots.
        For i = 0 To numHorzElements - 1
            hDC_DrawText(hBmp,
                         horzElementLabels(i),
                         CInt(xPosition),
                         CInt(graphSpace_height + (graphBorderThickness_Pixels * 2) + horzLine_heightMAX),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            xPosition = xPosition + (graphSet_width * (horzNumValsPerElement + 1))
        Next

        Return hBmp

    End Function
    ''' <summary>
    ''' Builds the 3D variant and returns an open bitmap handle. Layout, axis labels, grid and frame
    ''' repaint follow the gradient builder step for step; only the bars differ: each bar has a
    ''' stack of shifted rectangles behind it, which shows as a depth edge along its top and right.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph_3D(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As System.Drawing.Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As IntPtr

        Dim success As Boolean = False

        Dim hBmp As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)

        Dim textHeight_Pixels As Integer,
            canHoldHeight_Pixels As Integer,
            canHoldWidth_Pixels As Integer,
            textWidth_MAX As Integer,
            textHeight_MAX As Integer,
            textWidth As Integer,
            textHeight As Integer,
            vertLine_widthMAX As Integer,
            vertLine_heightMAX As Integer,
            horzLine_widthMAX As Integer,
            horzLine_heightMAX As Integer

        textHeight_Pixels = 0
        Dim text_Input As String = "W", fontName_Input As String = labelFont.Name, fontSize_Input As Integer = labelFont.SizeInPoints, isBold_Input As Boolean = labelFont.Bold, isItalic_Input As Boolean = labelFont.Italic, isUnderlined_Input As Boolean = labelFont.Underline, isStrikeout_Input As Boolean = labelFont.Strikeout, retX_Output As Integer, retY_Output As Integer
        TTF_GetTextDimensions(text_Input, fontName_Input, fontSize_Input, isBold_Input, isItalic_Input, isUnderlined_Input, isStrikeout_Input, retX_Output, retY_Output)


        Dim i As Integer

        textWidth_MAX = 0
        textHeight_MAX = 0
        'find pixel height of horizontal text labels
        For i = 0 To numHorzElements - 1
            TTF_GetTextDimensions(horzElementLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            If textWidth > textWidth_MAX Then textWidth_MAX = textWidth
            If textHeight > textHeight_MAX Then textHeight_MAX = textHeight
        Next

        vertLine_widthMAX = 0
        vertLine_heightMAX = 0
        'find pizel width/height of vertical line labels
        For i = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            If textWidth > vertLine_widthMAX Then vertLine_widthMAX = textWidth
            If textHeight > vertLine_heightMAX Then vertLine_heightMAX = textHeight
        Next

        If numVertLines = 0 Then
            TTF_GetTextDimensions(vertValMIN, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertLine_widthMAX, vertLine_heightMAX)
            TTF_GetTextDimensions(vertValMAX, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)

            If textWidth > vertLine_widthMAX Then vertLine_widthMAX = textWidth
            If textHeight > vertLine_heightMAX Then vertLine_heightMAX = textHeight
        End If

        ' Same fallback as in the gradient builder, so both margins stay nonzero when the
        ' horizontal labels measure nothing.
        If textHeight_MAX = 0 Then textHeight_MAX = vertLine_heightMAX
        horzLine_heightMAX = textHeight_MAX

        'use image width percentage for offset from left, allows for font resize
        canHoldWidth_Pixels = CInt(imgWidth_Pixels - vertLine_widthMAX * 1.2)
        canHoldHeight_Pixels = imgHeight_Pixels - textHeight_MAX * 2 '(*2 to leave room at bottom for horizontal labels)

        Dim graphStart_x As Integer,
            graphStart_y As Integer,
            graphSpace_width As Integer,
            graphSpace_height As Integer,
            xPosition As Double, yPosition As Double, yStep As Double,
            numVertElements As Integer

        graphStart_x = CInt(imgWidth_Pixels - canHoldWidth_Pixels + graphBorderThickness_Pixels)
        graphStart_y = CInt(canHoldHeight_Pixels - graphBorderThickness_Pixels - 1 + horzLine_heightMAX)
        graphSpace_width = CInt(canHoldWidth_Pixels - graphBorderThickness_Pixels * 2)
        graphSpace_height = CInt(canHoldHeight_Pixels - graphBorderThickness_Pixels * 2)

        Dim graphSet_width As Double,
            graphSet_length As Integer,
            currColor As Integer,
            val As Double,
            currValIndex As Integer

        graphSet_width = CDbl(graphSpace_width) / CDbl((numHorzElements * (horzNumValsPerElement + 1)))
        graphSet_length = CInt(numHorzElements * horzNumValsPerElement)

        xPosition = CDbl(graphStart_x - graphBorderThickness_Pixels)
        yPosition = CDbl(graphStart_y)
        ' A zero line count makes this divide by -1; that value is never used, because the loop is
        ' skipped and the fallback block recomputes yStep.
        yStep = CDbl((graphSpace_height - 0) / (numVertLines - 1))

        Dim vertGrid_thickness As Integer
        vertGrid_thickness = CInt(graphBorderThickness_Pixels / 2)
        If vertGrid_thickness < 1 Then vertGrid_thickness = 1

        For i = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(i) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            hDC_DrawText(hBmp,
                         vertLineLabels(i),
                         CInt(xPosition - textWidth),
                         CInt(yPosition - textHeight / 2),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            If i <> 0 And i <> numVertLines - 1 Then
                hDC_DrawLine(hBmp, graphStart_x - 1, CInt(yPosition), graphStart_x + graphSpace_width - 1, CInt(yPosition), vertGrid_thickness, graphBorderColor)
            End If

            yPosition -= yStep

        Next


        ' Fallback labels: vertValMIN at the bottom and vertValMAX one plot height above, drawn
        ' exactly as in the gradient builder.
        If numVertLines = 0 Then
            numVertLines = 2
            yStep = CDbl((graphSpace_height - 0) / (numVertLines - 1))

            TTF_GetTextDimensions(vertValMIN & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            hDC_DrawText(hBmp,
                         vertValMIN,
                         CInt(xPosition - textWidth),
                         CInt(yPosition - textHeight / 2),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            yPosition = yPosition - yStep
            TTF_GetTextDimensions(vertValMAX & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, textWidth, textHeight)
            hDC_DrawText(hBmp,
                         vertValMAX,
                         CInt(xPosition - textWidth),
                         CInt(yPosition - textHeight / 2),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            yPosition = yPosition - yStep
        End If

        Dim z As Integer,
            fadeColor As Integer,
            Hex As String,
            basePosition As Double

        ' The depth of the 3D edge is half the bar width, with a minimum of 1. CInt rounds half to
        ' even, so 28 px bars give 14 and 5 px bars give 2.
        z = CInt(graphSet_width / 2)
        If z < 1 Then z = 1

        ' Same baseline as gradientStart_y in the gradient builder: the value zero on the scale,
        ' or a point below the frame when vertValMIN is positive.
        basePosition = CDbl(graphStart_y) + CDbl(graphSpace_height) * CDbl((vertValMIN / (vertValMAX - vertValMIN)))

        xPosition = graphStart_x + (graphSet_width / 2)
        For i = 0 To graphSet_length - 1

            currValIndex = i Mod horzNumValsPerElement
            currColor = valColors(currValIndex)
            val = valValues(i) - vertValMIN

            ' Bar top in pixels above graphStart_y, with the same scaling and CInt rounding as in
            ' the gradient builder.
            yPosition = CInt(val / (vertValMAX - vertValMIN) * graphSpace_height)

            ' Zero values and values below the minimum are skipped, leaving their slot empty.
            If val >= 0 And valValues(i) <> 0 Then

                'rectangle is made wider and higher after each step, leaving a trail at the top
                'to give it a cool "reflecty" thing-i-ma-jig-ma-bob...

                If Color_Long_2_1bit(currColor, 20) Then
                    ' Color_Long_2_1bit with 20 chooses the direction of the shift. When it
                    ' returns True, the edge color is 25% of 255 (about 64) lighter per channel;
                    ' otherwise it is that much darker.
                    fadeColor = Color_Long_MakeLighter(currColor, 25)
                Else
                    fadeColor = Color_Long_MakeLighter(currColor, -25)
                End If
                Hex = Conversion.Hex(fadeColor)
                ' Draws from the largest offset down to zero so that nearer rectangles cover
                ' farther ones. Rectangle j is shifted j px right and j px up, so the fade color
                ' only shows as a stepped band along the bar's top and right. Example: z = 14
                ' gives offsets 13 down to 0.
                For j As Integer = z - 1 To 0 Step -1
                    'fade to fadecolor
                    If graphStart_y - yPosition - j > horzLine_heightMAX Then
                        ' An offset rectangle is drawn only while its top stays below row
                        ' horzLine_heightMAX, where the frame's top edge begins, so the edge of a
                        ' tall bar stops at the frame.
                        hDC_DrawRect(hBmp, CInt(xPosition) + j, CInt(basePosition - j), CInt(xPosition + graphSet_width - 1) + j, CInt(graphStart_y - yPosition - j), fadeColor, False)
                    End If
                Next

                'plot the intended color above that
                hDC_DrawRect(hBmp, CInt(xPosition), CInt(basePosition), CInt(xPosition + graphSet_width - 1), CInt(graphStart_y - yPosition), currColor, False)

            End If

            ' Bars are drawn left to right, so each later bar paints over any part of the previous
            ' bar's offsets it overlaps. The offsets are narrower than a slot, so an element's
            ' last bar keeps its full edge inside the gap slot.
            xPosition = xPosition + graphSet_width
            'if the current element's last val is written, also write space between
            'this gives spacing between elements
            If currValIndex = horzNumValsPerElement - 1 Then xPosition = xPosition + graphSet_width

        Next

        'create an effective border (erase top, then draw borders)
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + horzLine_heightMAX, imgBackColor, False)
        ' Frame repaint as in the gradient builder: the clear above removes any bar that
        ' overshoots vertValMAX, then this line draws the top edge.
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, 0 + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, 0 + horzLine_heightMAX, imgWidth_Pixels - canHoldWidth_Pixels + graphBorderThickness_Pixels - 1, canHoldHeight_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)

        'erase bottom txt above/below line, draw bottom edge
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, canHoldHeight_Pixels - graphBorderThickness_Pixels + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)
        ' The clear before this edge removes bar parts below the frame, and it must run before the
        ' horizontal labels, which sit in the area it wipes.
        hDC_DrawRect(hBmp, imgWidth_Pixels - canHoldWidth_Pixels, canHoldHeight_Pixels - graphBorderThickness_Pixels + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, 0 + canHoldHeight_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)

        'draw right edge
        hDC_DrawRect(hBmp, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + horzLine_heightMAX, 0 + imgWidth_Pixels - 1, 0 + canHoldHeight_Pixels - 1 + horzLine_heightMAX, graphBorderColor, False)

        'draw horiz labels
        xPosition = graphStart_x + (graphSet_width / 2)
        ' One label per element, starting at the x of that element's first bar and stepping one
        ' element width each time.
        For i = 0 To numHorzElements - 1
            hDC_DrawText(hBmp,
                         horzElementLabels(i),
                         CInt(xPosition),
                         CInt(graphSpace_height + (graphBorderThickness_Pixels * 2) + horzLine_heightMAX),
                         labelFont.Name,
                         labelFont.SizeInPoints,
                         labelFont.Bold,
                         labelFont.Italic,
                         labelFont.Underline,
                         labelFont.Strikeout,
                         0,
                         labelFontColor)

            xPosition = xPosition + (graphSet_width * (horzNumValsPerElement + 1))
        Next

        Return hBmp

    End Function

    ''' <summary>
    ''' Shifts each RGB channel by changePercent percent of 255 and clamps it to 0..255; negative
    ''' percentages darken. The sum is a Double narrowed to Integer with banker's rounding, so
    ''' RGB(200, 50, 0) at +70 becomes RGB(255, 228, 178): 378.5 is clamped to 255, 228.5 rounds to
    ''' 228 and 178.5 rounds to 178.
    ''' </summary>
    Public Function Color_Long_MakeLighter(ByVal inpColor As Integer, ByVal changePercent As Double) As Integer

        Dim R As Integer, G As Integer, B As Integer
        ' R, G and B are filled from inpColor by this call and then adjusted one at a time below.
        Color_Long_2_RGB(inpColor, R, G, B)

        R = R + (changePercent / 100 * 255)
        If R > 255 Then R = 255
        If R < 0 Then R = 0
        G = G + (changePercent / 100 * 255)
        If G > 255 Then G = 255
        If G < 0 Then G = 0
        B = B + (changePercent / 100 * 255)
        If B > 255 Then B = 255
        If B < 0 Then B = 0

        ' RGB packs the clamped channels back into a single integer: red plus green times 256 plus
        ' blue times 65536.
        Return RGB(R, G, B)

    End Function

End Module
