' Renders three kinds of grouped chart into a new 24-bit device context and returns its handle:
' gradient bars, shaded 3D bars, and dots joined by lines. It also re-encodes an image held in a
' memory stream. The three chart builders share one layout pass. They measure every label with
' TTF_GetTextDimensions to size the margins, derive the plot rectangle, draw the left value labels
' and grid lines, and plot the values slot by slot. They then repaint the area above and below the
' plot in the background color, draw the four borders and write the bottom element labels.
' valValues is read element by element, each element holding horzNumValsPerElement consecutive
' entries colored by their position inside the element. Color_Long_MakeLighter supplies the shades
' used by the gradient and 3D bars.
Imports System.Drawing.Imaging
Imports System.IO

Partial Module modDC

    '***************************************************************************
    '! Description (Build Graph BARGRAPH GRADIENT): 2015-9-12
    '***************************************************************************
    Public Function hDC_BuildGraph_BarGraph_Gradient(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As IntPtr
        ' Builds a grouped bar chart whose bars are filled with a vertical gradient between a
        ' lightened shade of the series color and the color itself, and returns the handle
        ' produced by hDC_Create with the chart drawn on it.
        Dim DoDrawBackground As Boolean = False

        'create the base image
        Dim hDC As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)
        Dim mainLabelHeight As Integer
        Dim mainLabelHeight_Output As Integer = 0
        Dim labelStr As String = "W"
        Dim fName As String = labelFont.Name
        Dim fSizePoints As Integer = labelFont.SizeInPoints
        Dim fBold As Boolean = labelFont.Bold
        Dim FItalic As Boolean = labelFont.Italic
        Dim fUnderline As Boolean = labelFont.Underline
        Dim fStrikeOut As Boolean = labelFont.Strikeout
        Dim j, x, y, i As Integer
        Dim labelWidth As Integer
        Dim labelHeight As Integer
        Dim maxLabelWidth_Left As Integer
        Dim maxLabelHeight_Left As Integer
        Dim maxLabelWidth_Bottom As Integer
        Dim maxLabelHeight_Bottom As Integer
        Dim labelX, labelY, labelEndX As Integer
        Dim graphVertStartX, graphVertStartY, graphVertEndX, graphVertEndY, graphZeroStartX, graphZeroStartY, graphZeroEndX, graphZeroEndY, graphHeight, graphWidth, graphSpacingVert As Integer
        Dim graphSpacingHorz As Double
        Dim valX As Double
        Dim numValues As Integer
        Dim graphMaxValueHeight As Double
        Dim maxValLabelHeight As Integer
        Dim lineX, lineY, lineYSpacing As Double
        Dim valCounter, lineThickness As Integer
        Dim valRemainder As Integer
        Dim valColor_Long As Integer
        Dim branchThickness As Integer
        Dim numValuesVert As Integer
        Dim barTop As Integer
        Dim barWidth As Integer
        Dim strHexCode As String
        Dim hexCodeVal As Integer
        Dim barBottom As Integer
        Dim hexCodeVal_02 As Integer
        Dim shadeAmount As Integer
        Dim zeroLinePosY As Double
        Dim valShadeAmount As Integer
        Dim valHexCode_02 As Integer
        Dim dimCounter As Integer
        Dim valColor_Long_02 As Integer
        Dim shadowThickness As Integer
        Dim valAdjust As Double

        'determine the main label font height
        TTF_GetTextDimensions(labelStr, fName, fSizePoints, fBold, FItalic, fUnderline, fStrikeOut, mainLabelHeight_Output, mainLabelHeight)

        'determine the max label width and height
        maxLabelWidth_Left = 0
        maxLabelHeight_Left = 0
        maxLabelWidth_Bottom = 0
        maxLabelHeight_Bottom = 0

        ' The tallest bottom label decides how much room is kept above and below the plot; each
        ' label is measured with the full font description of labelFont.
        For j = 0 To numHorzElements - 1
            TTF_GetTextDimensions(horzElementLabels(j), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Bottom Then maxLabelWidth_Bottom = labelWidth
            If labelHeight > maxLabelHeight_Bottom Then maxLabelHeight_Bottom = labelHeight
        Next j

        ' The widest left label decides the left margin, which is widened by a factor of 1.2
        ' below.
        For j = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(j), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Left Then maxLabelWidth_Left = labelWidth
            If labelHeight > maxLabelHeight_Left Then maxLabelHeight_Left = labelHeight
        Next j

        'handle special case where numVertLines=0
        If numVertLines = 0 Then
            ' With no left labels supplied, the MIN and MAX numbers are measured instead, since
            ' those are what get drawn later; the first call writes straight into the maxima and
            ' the second can only raise them.
            TTF_GetTextDimensions(CStr(vertValMIN), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, maxLabelWidth_Left, maxLabelHeight_Left)
            TTF_GetTextDimensions(CStr(vertValMAX), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Left Then maxLabelWidth_Left = labelWidth
            If labelHeight > maxLabelHeight_Left Then maxLabelHeight_Left = labelHeight
        End If

        ' When no bottom label has any height, for example when numHorzElements is zero, the
        ' bottom margin borrows the left label height so the plot still leaves room above and
        ' below.
        If maxLabelHeight_Bottom = 0 Then maxLabelHeight_Bottom = maxLabelHeight_Left

        'set the graph margin
        graphZeroStartY = maxLabelHeight_Bottom

        'determine the app main canvas margins
        graphVertStartX = CDbl(imgWidth_Pixels - maxLabelWidth_Left * 1.2)
        ' Worked example used in the comments below: a 400x300 image, widest left label 30, bottom
        ' label height 12, border 2. The top margin graphZeroStartY is 12, and graphVertStartX =
        ' 400 - 36 = 364 is the width of plot plus borders. graphVertStartY = 300 - 24 = 276 is
        ' their height, leaving one label height above and one below.
        graphVertStartY = imgHeight_Pixels - maxLabelHeight_Bottom * 2


        'determine the app main canvas margins
        graphVertEndX = imgWidth_Pixels - graphVertStartX + graphBorderThickness_Pixels
        ' graphVertEndX is the first column inside the left border (400 - 364 + 2 = 38) and
        ' graphVertEndY the last row inside the bottom border (276 - 2 - 1 + 12 = 285); value and
        ' label positions are measured from these two.
        graphVertEndY = graphVertStartY - graphBorderThickness_Pixels - 1 + graphZeroStartY

        'determine the main graph area
        graphWidth = graphVertStartX - graphBorderThickness_Pixels * 2
        ' Inner plot size without both borders is 364 - 4 = 360 by 276 - 4 = 272; values map onto
        ' graphHeight, so row 285 stands for MIN and row 285 - 272 = 13 for MAX.
        graphHeight = graphVertStartY - graphBorderThickness_Pixels * 2

        'determine the spacing between vertical values (dividing by +1 for spacing)
        graphSpacingHorz = CDbl(graphWidth) / CDbl((numHorzElements * (horzNumValsPerElement + 1)))

        'determine the number of values
        numValues = numHorzElements * horzNumValsPerElement

        'draw the left (vertical) labels
        lineX = graphVertEndX - graphBorderThickness_Pixels
        ' lineX (38 - 2 = 36 in the example) is the outer edge of the left border, against which
        ' the left labels are right-aligned; lineY starts at the bottom row and moves up.
        lineY = graphVertEndY
        ' With five lines the step is 272 / 4 = 68, giving rows 285, 217, 149, 81 and 13; this
        ' even spacing needs numVertLines of 2 or more, and the zero case replaces the step
        ' further down.
        lineYSpacing = (CDbl(graphHeight - 0) / CDbl(numVertLines - 1))

        'draw the vertical line separator
        branchThickness = CInt(graphBorderThickness_Pixels / 2.0)
        ' Grid lines are half the border thickness rounded by CInt, but at least 1 pixel: a border
        ' of 1 gives CInt(0.5) = 0, which is raised to 1.
        If branchThickness < 1 Then branchThickness = 1

        For j = 0 To numVertLines - 1
            ' Measuring with an extra "z" makes the label end one character width short of lineX,
            ' leaving a gap before the border; the label itself is drawn without the z and centred
            ' vertically on its row.
            TTF_GetTextDimensions(vertLineLabels(j) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, vertLineLabels(j), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'draw the separator line
            If j <> 0 And j <> numVertLines - 1 Then
                ' The first and last rows coincide with the bottom and top borders, so only the
                ' inner rows get a grid line, spanning the plot width from just inside the left
                ' border.
                hDC_DrawLine(hDC, CInt(graphVertEndX - 1), CInt(lineY), CInt(graphVertEndX + graphWidth - 1), CInt(lineY), branchThickness, graphBorderColor)
            End If

            'increment line Pos
            lineY = lineY - lineYSpacing
        Next j

        'handle special case where numVertLines=0
        If numVertLines = 0 Then

            'set numVertLines to 2
            numVertLines = 2

            ' Recomputed because the step above was taken with a count of zero; with two rows the
            ' step is the full graphHeight, so MIN lands on the bottom row and MAX on the top row.
            lineYSpacing = (CDbl(graphHeight - 0) / CDbl((numVertLines - 1)))

            ' Same z-padded right alignment as the supplied labels, using the MIN and MAX numbers
            ' as text.
            TTF_GetTextDimensions(CStr(vertValMIN) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, CStr(vertValMIN), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'increment line Pos
            lineY = lineY - lineYSpacing

            TTF_GetTextDimensions(CStr(vertValMAX) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, CStr(vertValMAX), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'increment line Pos
            lineY = lineY - lineYSpacing

        End If

        'determine the zero line position
        zeroLinePosY = graphVertEndY + graphHeight * (vertValMIN / (vertValMAX - vertValMIN))

        'determine the position of the first val
        valX = CDbl(graphVertEndX) + CDbl(graphSpacingHorz) / 2.0

        'loop through all values
        For j = 0 To numValues - 1

            ' j walks valValues in element order; j Mod horzNumValsPerElement is the bar's
            ' position inside its element. After each bar valX moves one slot right, and after an
            ' element's last bar one empty slot is skipped. With 4 elements of 2 bars the slots
            ' are 360 / 12 = 30 wide, bars start at 53 and 83, and the next element at 143.
            valCounter = j Mod horzNumValsPerElement
            ' The position inside the element picks the color, so valColors needs one entry per
            ' position and every element repeats the same color order.
            valColor_Long = valColors(valCounter)
            ' valAdjust is the value's distance above MIN; values below MIN give a negative
            ' distance and are not drawn.
            valAdjust = valValues(j) - vertValMIN
            ' Pixel height above the bottom row: with MIN 0, MAX 100 and a value of 50 it is
            ' CInt(0.5 * 272) = 136, so the bar top is row 285 - 136 = 149.
            valRemainder = CInt(valAdjust / (vertValMAX - vertValMIN) * graphHeight)

            ' Bars run from the zero line to the value's row. With MIN -50 and MAX 50 the zero
            ' line sits at 285 + 272 * -0.5 = 149. A value of -25 has valAdjust 25, or 68 pixels,
            ' so its bar spans rows 149 down to 217. A value of exactly zero draws nothing.
            If valAdjust >= 0 Then

                If valValues(j) <> 0 Then

                    '*** new method (2015-9-17)
                    valColor_Long_02 = Color_Long_MakeLighter(valColor_Long, 70.0)
                    ' The lighter color raises each channel by 70 percent of 255 (CInt(178.5) =
                    ' 178, clamped at 255); the rectangle is one slot wide from valX and spans
                    ' between the zero line and the value's row.
                    hDC_DrawGradientRect(hDC, valColor_Long_02, valColor_Long, False, True, CInt(valX), CInt(zeroLinePosY), CInt(valX + graphSpacingHorz - 1), CInt(graphVertEndY - valRemainder))

                End If

            End If

            'increment vertical position
            valX = valX + graphSpacingHorz

            'check to see if end of element
            If valCounter = horzNumValsPerElement - 1 Then

                'increment vertical position
                valX = valX + graphSpacingHorz

            End If


        Next j

        'hide the top and left sides
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + graphZeroStartY, imgBackColor, False)

        'draw the top border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0 + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the left border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0 + graphZeroStartY, imgWidth_Pixels - graphVertStartX + graphBorderThickness_Pixels - 1, graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'hide the bottom and right sides
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, graphVertStartY - graphBorderThickness_Pixels + graphZeroStartY, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)

        'draw the bottom border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, graphVertStartY - graphBorderThickness_Pixels + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the right border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the bottom (horizontal) labels
        valX = CDbl(graphVertEndX) + CDbl(graphSpacingHorz) / 2.0

        'loop through all horzElementsLabels
        For j = 0 To numHorzElements - 1
            ' Labels are written only after the background-colored rectangles above have cleared
            ' the margins, including bar parts pushed past the top by values above MAX, so the
            ' labels are not erased. Each label starts at the left of its element's first slot, at
            ' row 272 + 4 + 12 = 288, just under the bottom border rows 286 and 287.
            Call hDC_DrawText(hDC, horzElementLabels(j), CInt(valX), CInt(graphHeight + graphBorderThickness_Pixels * 2 + graphZeroStartY), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            ' Moves one whole element, that is bars per element plus one slots: 3 * 30 = 90 pixels
            ' in the example, giving 53, 143, 233 and 323.
            valX = valX + graphSpacingHorz * (horzNumValsPerElement + 1)
        Next j

        'return the value
        hDC_BuildGraph_BarGraph_Gradient = hDC

    End Function

    ' Name:  hDC_BuildGraph_BarGraph_3D()
    ' Inputs:
    '           numHorzElements As Integer                   - number of vertical elements
    '           horzElementLabels() As String                   - vertical element labels
    '           numVertLines As Integer                   - number of horizontal lines
    '           vertLineLabels() As String                      - horizontal line s (left)
    '           vertValMAX As Integer                       - max horizontal line value
    '           vertValMIN As Integer                       - min horizontal line value
    '           horzNumValsPerElement As Integer                      - number of vertical bars per element
    '           valColors() As Integer                  - bar colors
    '           valValues() As Double                   - values
    '           imgWidth_Pixels As Integer                  - output image width
    '           imgHeight_Pixels As Integer                  - output image height
    '           imgBackColor As Integer                  - output image background color
    '           labelFont As Font            - label font
    '           labelFontColor As Integer                   - label text color
    '           graphBorderThickness_Pixels As Integer                  - graph border thickness
    '           graphBorderColor As Integer                  - graph border color
    ' Outputs: IntPtr (hDC)
    ' Description:  build a bar graph

    '***************************************************************************
    '! Description (Build Graph BARGRAPH 3D): 2015-9-12
    '***************************************************************************
    Public Function hDC_BuildGraph_BarGraph_3D(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As IntPtr
        ' Builds the same grouped bar chart as hDC_BuildGraph_BarGraph_Gradient, but each bar is
        ' solid and backed by a stack of offset copies in a shifted shade that give it depth.
        Dim DoDrawBackground As Boolean = False

        'create the base image
        Dim hDC As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)
        Dim mainLabelHeight As Integer
        Dim mainLabelHeight_Output As Integer = 0
        Dim labelStr As String = "W"
        Dim fName As String = labelFont.Name
        Dim fSizePoints As Integer = labelFont.SizeInPoints
        Dim fBold As Boolean = labelFont.Bold
        Dim FItalic As Boolean = labelFont.Italic
        Dim fUnderline As Boolean = labelFont.Underline
        Dim fStrikeOut As Boolean = labelFont.Strikeout
        Dim j, x, y, i As Integer
        Dim labelWidth As Integer
        Dim labelHeight As Integer
        Dim maxLabelWidth_Left As Integer
        Dim maxLabelHeight_Left As Integer
        Dim maxLabelWidth_Bottom As Integer
        Dim maxLabelHeight_Bottom As Integer
        Dim labelX, labelY, labelEndX As Integer
        Dim graphVertStartX, graphVertStartY, graphVertEndX, graphVertEndY, graphZeroStartX, graphZeroStartY, graphZeroEndX, graphZeroEndY, graphHeight, graphWidth, graphSpacingVert As Integer
        Dim graphSpacingHorz As Double
        Dim valX As Double
        Dim numValues As Integer
        Dim graphMaxValueHeight As Double
        Dim maxValLabelHeight As Integer
        Dim lineX, lineY, lineYSpacing As Double
        Dim valCounter, lineThickness As Integer
        Dim valRemainder As Integer
        Dim valColor_Long As Integer
        Dim branchThickness As Integer
        Dim numValuesVert As Integer
        Dim barTop As Integer
        Dim barWidth As Integer
        Dim strHexCode As String
        Dim hexCodeVal As Integer
        Dim barBottom As Integer
        Dim hexCodeVal_02 As Integer
        Dim shadeAmount As Integer
        Dim zeroLinePosY As Double
        Dim valShadeAmount As Integer
        Dim valHexCode_02 As Integer
        Dim dimCounter As Integer
        Dim valColor_Long_02 As Integer
        Dim shadowThickness As Integer
        Dim valAdjust As Double

        'determine the main label font height
        TTF_GetTextDimensions(labelStr, fName, fSizePoints, fBold, FItalic, fUnderline, fStrikeOut, mainLabelHeight_Output, mainLabelHeight)

        'determine the max label width and height
        maxLabelWidth_Left = 0
        maxLabelHeight_Left = 0
        maxLabelWidth_Bottom = 0
        maxLabelHeight_Bottom = 0

        For j = 0 To numHorzElements - 1
            TTF_GetTextDimensions(horzElementLabels(j), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Bottom Then maxLabelWidth_Bottom = labelWidth
            If labelHeight > maxLabelHeight_Bottom Then maxLabelHeight_Bottom = labelHeight
        Next j

        For j = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(j), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Left Then maxLabelWidth_Left = labelWidth
            If labelHeight > maxLabelHeight_Left Then maxLabelHeight_Left = labelHeight
        Next j

        'handle special case where numVertLines=0
        If numVertLines = 0 Then
            TTF_GetTextDimensions(CStr(vertValMIN), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, maxLabelWidth_Left, maxLabelHeight_Left)
            TTF_GetTextDimensions(CStr(vertValMAX), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Left Then maxLabelWidth_Left = labelWidth
            If labelHeight > maxLabelHeight_Left Then maxLabelHeight_Left = labelHeight
        End If

        If maxLabelHeight_Bottom = 0 Then maxLabelHeight_Bottom = maxLabelHeight_Left

        'set the graph margin
        graphZeroStartY = maxLabelHeight_Bottom

        'determine the app main canvas margins
        graphVertStartX = CDbl(imgWidth_Pixels - maxLabelWidth_Left * 1.2)
        ' The margin, plot and slot geometry match the gradient chart exactly, so the same worked
        ' numbers apply: first inner column 38, bottom row 285, plot 272 tall, slots 30 wide.
        graphVertStartY = imgHeight_Pixels - maxLabelHeight_Bottom * 2


        'determine the app main canvas margins
        graphVertEndX = imgWidth_Pixels - graphVertStartX + graphBorderThickness_Pixels
        graphVertEndY = graphVertStartY - graphBorderThickness_Pixels - 1 + graphZeroStartY

        'determine the main graph area
        graphWidth = graphVertStartX - graphBorderThickness_Pixels * 2
        graphHeight = graphVertStartY - graphBorderThickness_Pixels * 2

        'determine the spacing between vertical values (dividing by +1 for spacing)
        graphSpacingHorz = CDbl(graphWidth) / CDbl((numHorzElements * (horzNumValsPerElement + 1)))

        'determine the number of values
        numValues = numHorzElements * horzNumValsPerElement

        'draw the left (vertical) labels
        lineX = graphVertEndX - graphBorderThickness_Pixels
        lineY = graphVertEndY
        lineYSpacing = (CDbl(graphHeight - 0) / CDbl(numVertLines - 1))

        'draw the vertical line separator
        branchThickness = CInt(graphBorderThickness_Pixels / 2.0)
        If branchThickness < 1 Then branchThickness = 1

        For j = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(j) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, vertLineLabels(j), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'draw the separator line
            If j <> 0 And j <> numVertLines - 1 Then
                hDC_DrawLine(hDC, CInt(graphVertEndX - 1), CInt(lineY), CInt(graphVertEndX + graphWidth - 1), CInt(lineY), branchThickness, graphBorderColor)
            End If

            'increment line Pos
            lineY = lineY - lineYSpacing
        Next j

        'handle special case where numVertLines=0
        If numVertLines = 0 Then

            'set numVertLines to 2
            numVertLines = 2

            lineYSpacing = (CDbl(graphHeight - 0) / CDbl((numVertLines - 1)))

            TTF_GetTextDimensions(CStr(vertValMIN) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, CStr(vertValMIN), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'increment line Pos
            lineY = lineY - lineYSpacing

            TTF_GetTextDimensions(CStr(vertValMAX) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, CStr(vertValMAX), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'increment line Pos
            lineY = lineY - lineYSpacing

        End If

        'determine the barWidth
        barWidth = CInt(graphSpacingHorz / 2)
        ' barWidth, half a slot rounded by CInt and at least 1, is the depth of the shadow in
        ' pixels: a 30-pixel slot gives 15 offset copies.
        If barWidth < 1 Then barWidth = 1

        'determine the zero line position
        zeroLinePosY = graphVertEndY + graphHeight * (vertValMIN / (vertValMAX - vertValMIN))

        'determine the position of the first val
        valX = CDbl(graphVertEndX) + CDbl(graphSpacingHorz) / 2.0

        'loop through all values
        For j = 0 To numValues - 1

            ' Values, colors and slot positions are taken exactly as in the gradient chart; only
            ' the way a bar is filled differs.
            valCounter = j Mod horzNumValsPerElement
            valColor_Long = valColors(valCounter)
            valAdjust = valValues(j) - vertValMIN
            valRemainder = CInt(valAdjust / (vertValMAX - vertValMIN) * graphHeight)

            If valAdjust >= 0 Then

                If valValues(j) <> 0 Then

                    'create color shades
                    If Color_Long_2_1bit(valColor_Long, 20) = True Then
                        ' Color_Long_2_1bit decides the direction of the shade. A True result
                        ' lightens every channel by 25 percent of 255 (63.75 added, so 100 becomes
                        ' 164). Otherwise the same amount is subtracted (100 becomes 36), with
                        ' both clamped to 0–255.
                        barBottom = Color_Long_MakeLighter(valColor_Long, 25.0)
                    Else
                        barBottom = Color_Long_MakeLighter(valColor_Long, -25)
                    End If
                    strHexCode = Hex(barBottom)

                    'draw the shadow
                    For dimCounter = barWidth - 1 To 0 Step -1
                        ' Copies are drawn from the farthest offset, barWidth - 1, down to 0, each
                        ' shifted right and up by dimCounter, so nearer copies overlap farther
                        ' ones. A copy is skipped whole when its top would not stay below row
                        ' graphZeroStartY, which keeps the shadow out of the top margin.
                        If graphVertEndY - valRemainder - dimCounter > graphZeroStartY Then
                            ' Offset 0 matches the bar itself; the front bar drawn next in the
                            ' series color covers it, leaving only the shifted edges visible to
                            ' the right and above.
                            hDC_DrawRect(hDC, CInt(valX) + dimCounter, CInt(zeroLinePosY - dimCounter), CInt(valX + graphSpacingHorz - 1.0) + dimCounter, CInt(graphVertEndY - valRemainder - dimCounter), CInt(barBottom), False)
                        End If
                    Next dimCounter

                    'draw the rect
                    hDC_DrawRect(hDC, CInt(valX), CInt(zeroLinePosY), CInt(valX + graphSpacingHorz - 1), CInt(graphVertEndY - valRemainder), CInt(valColor_Long), False)

                End If

            End If

            'increment vertical position
            valX = valX + graphSpacingHorz

            'check to see if end of element
            If valCounter = horzNumValsPerElement - 1 Then

                'increment vertical position
                valX = valX + graphSpacingHorz

            End If


        Next j

        'hide the top and left sides
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + graphZeroStartY, imgBackColor, False)

        'draw the top border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0 + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the left border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0 + graphZeroStartY, imgWidth_Pixels - graphVertStartX + graphBorderThickness_Pixels - 1, graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'hide the bottom and right sides
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, graphVertStartY - graphBorderThickness_Pixels + graphZeroStartY, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)

        'draw the bottom border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, graphVertStartY - graphBorderThickness_Pixels + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the right border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the bottom (horizontal) labels
        valX = CDbl(graphVertEndX) + CDbl(graphSpacingHorz) / 2.0

        'loop through all horzElementsLabels
        For j = 0 To numHorzElements - 1
            Call hDC_DrawText(hDC, horzElementLabels(j), CInt(valX), CInt(graphHeight + graphBorderThickness_Pixels * 2 + graphZeroStartY), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            valX = valX + graphSpacingHorz * (horzNumValsPerElement + 1)
        Next j

        'return the value
        hDC_BuildGraph_BarGraph_3D = hDC

    End Function

    ''' <summary>
    ''' Shifts all three channels of a packed color by the same amount, changePercent percent of
    ''' 255, and clamps each to 0–255, so a negative percentage darkens. For example, +70 on a
    ''' channel of 200 gives CInt(378.5) = 378, clamped to 255.
    ''' </summary>
    Public Function Color_Long_MakeLighter(ByVal inpColor As Integer, ByVal changePercent As Double) As Integer
        Dim inpRed As Integer
        Dim inpGreen As Integer
        Dim inpBlue As Integer

        'get the inp rgb
        Call Color_Long_2_RGB(inpColor, inpRed, inpGreen, inpBlue)

        'get the new rgb values
        inpRed = CInt(inpRed + (changePercent / 100.0 * 255))
        If inpRed > 255 Then inpRed = 255
        If inpRed < 0 Then inpRed = 0

        inpGreen = CInt(inpGreen + (changePercent / 100.0 * 255))
        If inpGreen > 255 Then inpGreen = 255
        If inpGreen < 0 Then inpGreen = 0

        inpBlue = CInt(inpBlue + (changePercent / 100.0 * 255))
        If inpBlue > 255 Then inpBlue = 255
        If inpBlue < 0 Then inpBlue = 0

        ' The Visual Basic RGB function packs red into the low byte, then green, then blue.
        Return RGB(inpRed, inpGreen, inpBlue)

    End Function

    '***************************************************************************
    '! Description (Build Graph DOTGRAPH): 2015-9-12
    '***************************************************************************
    Public Function hDC_BuildGraph_DotGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As IntPtr
        ' Builds a dot-and-line chart on the same layout as the bar charts. Each value is a dot at
        ' the centre of its slot, joined to the dot of the same series position in the previous
        ' element, so each series becomes a polyline across the elements.
        Dim DoDrawBackground As Boolean = False

        'create the base image
        Dim hDC As IntPtr = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor, True)
        Dim mainLabelHeight As Integer
        Dim mainLabelHeight_Output As Integer = 0
        Dim labelStr As String = "W"
        Dim fName As String = labelFont.Name
        Dim fSizePoints As Integer = labelFont.SizeInPoints
        Dim fBold As Boolean = labelFont.Bold
        Dim FItalic As Boolean = labelFont.Italic
        Dim fUnderline As Boolean = labelFont.Underline
        Dim fStrikeOut As Boolean = labelFont.Strikeout
        Dim j, x, y, i As Integer
        Dim labelWidth As Integer
        Dim labelHeight As Integer
        Dim maxLabelWidth_Left As Integer
        Dim maxLabelHeight_Left As Integer
        Dim maxLabelWidth_Bottom As Integer
        Dim maxLabelHeight_Bottom As Integer
        Dim labelX, labelY, labelEndX As Integer
        Dim graphVertStartX, graphVertStartY, graphVertEndX, graphVertEndY, graphZeroStartX, graphZeroStartY, graphZeroEndX, graphZeroEndY, graphHeight, graphWidth, graphSpacingVert As Integer
        Dim graphSpacingHorz As Double
        Dim valX As Double
        Dim numValues As Integer
        Dim graphMaxValueHeight As Double
        Dim maxValLabelHeight As Integer
        Dim lineX, lineY, lineYSpacing As Double
        Dim valCounter, lineThickness As Integer
        Dim valRemainder As Integer
        Dim valColor_Long As Integer
        Dim branchThickness As Integer
        Dim numValuesVert As Integer
        Dim dotDiameter As Integer
        Dim strHexCode As String
        Dim valRemainder_Prev As Integer
        Dim dotThickness As Integer
        Dim barBottom As Integer
        Dim hexCodeVal_02 As Integer
        Dim shadeAmount As Integer
        Dim zeroLinePosY As Double
        Dim valShadeAmount As Integer
        Dim valHexCode_02 As Integer
        Dim dimCounter As Integer
        Dim valColor_Long_02 As Integer
        Dim shadowThickness As Integer
        Dim valAdjust As Double

        'determine the main label font height
        TTF_GetTextDimensions(labelStr, fName, fSizePoints, fBold, FItalic, fUnderline, fStrikeOut, mainLabelHeight_Output, mainLabelHeight)

        'determine the max label width and height
        maxLabelWidth_Left = 0
        maxLabelHeight_Left = 0
        maxLabelWidth_Bottom = 0
        maxLabelHeight_Bottom = 0

        For j = 0 To numHorzElements - 1
            TTF_GetTextDimensions(horzElementLabels(j), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Bottom Then maxLabelWidth_Bottom = labelWidth
            If labelHeight > maxLabelHeight_Bottom Then maxLabelHeight_Bottom = labelHeight
        Next j

        For j = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(j), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Left Then maxLabelWidth_Left = labelWidth
            If labelHeight > maxLabelHeight_Left Then maxLabelHeight_Left = labelHeight
        Next j

        'handle special case where numVertLines=0
        If numVertLines = 0 Then
            TTF_GetTextDimensions(CStr(vertValMIN), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, maxLabelWidth_Left, maxLabelHeight_Left)
            TTF_GetTextDimensions(CStr(vertValMAX), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            If labelWidth > maxLabelWidth_Left Then maxLabelWidth_Left = labelWidth
            If labelHeight > maxLabelHeight_Left Then maxLabelHeight_Left = labelHeight
        End If

        If maxLabelHeight_Bottom = 0 Then maxLabelHeight_Bottom = maxLabelHeight_Left

        'set the graph margin
        graphZeroStartY = maxLabelHeight_Bottom

        'determine the app main canvas margins
        graphVertStartX = CDbl(imgWidth_Pixels - maxLabelWidth_Left * 1.2)
        graphVertStartY = imgHeight_Pixels - maxLabelHeight_Bottom * 2


        'determine the app main canvas margins
        graphVertEndX = imgWidth_Pixels - graphVertStartX + graphBorderThickness_Pixels
        graphVertEndY = graphVertStartY - graphBorderThickness_Pixels - 1 + graphZeroStartY

        'determine the main graph area
        graphWidth = graphVertStartX - graphBorderThickness_Pixels * 2
        graphHeight = graphVertStartY - graphBorderThickness_Pixels * 2

        'determine the spacing between vertical values (dividing by +1 for spacing)
        graphSpacingHorz = CDbl(graphWidth) / CDbl((numHorzElements * (horzNumValsPerElement + 1)))

        'determine the number of values
        numValues = numHorzElements * horzNumValsPerElement

        'draw the left (vertical) labels
        lineX = graphVertEndX - graphBorderThickness_Pixels
        lineY = graphVertEndY
        lineYSpacing = (CDbl(graphHeight - 0) / CDbl(numVertLines - 1))

        'draw the vertical line separator
        branchThickness = CInt(graphBorderThickness_Pixels / 2.0)
        If branchThickness < 1 Then branchThickness = 1

        For j = 0 To numVertLines - 1
            TTF_GetTextDimensions(vertLineLabels(j) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, vertLineLabels(j), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'draw the separator line
            If j <> 0 And j <> numVertLines - 1 Then
                hDC_DrawLine(hDC, CInt(graphVertEndX - 1), CInt(lineY), CInt(graphVertEndX + graphWidth - 1), CInt(lineY), branchThickness, graphBorderColor)
            End If

            'increment line Pos
            lineY = lineY - lineYSpacing
        Next j

        'handle special case where numVertLines=0
        If numVertLines = 0 Then

            'set numVertLines to 2
            numVertLines = 2

            lineYSpacing = (CDbl(graphHeight - 0) / CDbl((numVertLines - 1)))

            TTF_GetTextDimensions(CStr(vertValMIN) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, CStr(vertValMIN), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'increment line Pos
            lineY = lineY - lineYSpacing

            TTF_GetTextDimensions(CStr(vertValMAX) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, labelWidth, labelHeight)
            hDC_DrawText(hDC, CStr(vertValMAX), CInt(lineX - labelWidth), CInt(lineY - labelHeight / 2.0), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            'increment line Pos
            lineY = lineY - lineYSpacing

        End If

        valRemainder_Prev = 0

        'determine the dotDiameter and dotThickness
        dotDiameter = CInt(graphSpacingHorz / 2)
        ' Dots are half a slot across (CInt(30 / 2) = 15 in the example) and the connecting lines
        ' half that again by integer division (15 \ 2 = 7).
        dotThickness = dotDiameter \ 2
        If dotThickness = dotDiameter And dotThickness > 1 Then dotThickness = dotThickness - 1

        'determine the zero line position
        zeroLinePosY = graphVertEndY + graphHeight * (vertValMIN / (vertValMAX - vertValMIN))

        'determine the position of the first val
        valX = CDbl(graphVertEndX) + CDbl(graphSpacingHorz) / 2.0

        'loop through all values
        For j = 0 To numValues - 1

            ' As in the bar charts, the position inside the element picks the color, which here is
            ' also the color of that series' connecting lines.
            valCounter = j Mod horzNumValsPerElement
            valColor_Long = valColors(valCounter)
            valAdjust = valValues(j) - vertValMIN
            valRemainder = CInt(valAdjust / (vertValMAX - vertValMIN) * graphHeight)

            ' Every value gets a dot, with no MIN or zero check. It is centred horizontally at
            ' CInt(valX) + CInt(slot / 2), which is 53 + 15 = 68 for the first, and vertically on
            ' the value's row. Values outside MIN..MAX land outside the plot, and the parts in the
            ' top or bottom margins are cleared by the margin repaint.
            hDC_DrawCircle(hDC, CInt(valX) + CInt(graphSpacingHorz / 2.0), CInt(graphVertEndY - valRemainder), dotDiameter, valColor_Long, False)

            'draw the value line
            If j >= horzNumValsPerElement Then

                ' Entries of the first element have no predecessor, so lines start from the second
                ' element; the earlier point's height is recomputed from valValues(j -
                ' horzNumValsPerElement), one element back in the array.
                valRemainder_Prev = CInt(((valValues(j - horzNumValsPerElement)) - vertValMIN) / (vertValMAX - vertValMIN) * graphHeight)
                ' The line's other end is one element width to the left, valX - slot * (perElement
                ' + 1), plus the same half-slot centring; with 30-pixel slots and 2 per element
                ' the dot at 158 joins back to 68.
                hDC_DrawLine(hDC, CInt(valX) + CInt(graphSpacingHorz / 2.0), CInt(graphVertEndY - valRemainder), CInt(valX - graphSpacingHorz * (horzNumValsPerElement + 1)) + CInt(graphSpacingHorz / 2.0), CInt(graphVertEndY - valRemainder_Prev), dotThickness, valColor_Long)

            End If


            'increment vertical position
            valX = valX + graphSpacingHorz

            'check to see if end of element
            If valCounter = horzNumValsPerElement - 1 Then

                'increment vertical position
                valX = valX + graphSpacingHorz

            End If


        Next j

        'hide the top and left sides
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + graphZeroStartY, imgBackColor, False)

        'draw the top border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0 + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphBorderThickness_Pixels - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the left border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, 0 + graphZeroStartY, imgWidth_Pixels - graphVertStartX + graphBorderThickness_Pixels - 1, graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'hide the bottom and right sides
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, graphVertStartY - graphBorderThickness_Pixels + graphZeroStartY, 0 + imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)

        'draw the bottom border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphVertStartX, graphVertStartY - graphBorderThickness_Pixels + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the right border
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, 0 + graphZeroStartY, 0 + imgWidth_Pixels - 1, 0 + graphVertStartY - 1 + graphZeroStartY, graphBorderColor, False)

        'draw the bottom (horizontal) labels
        valX = CDbl(graphVertEndX) + CDbl(graphSpacingHorz) / 2.0

        'loop through all horzElementsLabels
        For j = 0 To numHorzElements - 1
            Call hDC_DrawText(hDC, horzElementLabels(j), CInt(valX), CInt(graphHeight + graphBorderThickness_Pixels * 2 + graphZeroStartY), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            valX = valX + graphSpacingHorz * (horzNumValsPerElement + 1)
        Next j

        'return the value
        hDC_BuildGraph_DotGraph = hDC

    End Function

    ''' <summary>
    ''' Decodes the image in inpImageStream and passes it to Image_Resample with the target size and
    ''' resolution. It then encodes the result in outFormat into a new MemoryStream. That stream
    ''' replaces whatever outImageStream referred to, which is why the parameter is ByRef.
    ''' </summary>
    Public Sub ImageStream_Resample(ByRef inpImageStream As MemoryStream, ByRef outImageStream As MemoryStream, ByVal newWidth As Integer, ByVal newHeight As Integer, ByVal newDPIx As Integer, ByVal newDPIy As Integer, ByVal outFormat As ImageFormat)
        ' Image.FromStream reads from the stream's current position and throws ArgumentException
        ' when the data is not a decodable image; the input stream is left open for the caller.
        Dim inpImage As Image = Image.FromStream(inpImageStream)
        ' outImage starts as Nothing and is expected to come back set from Image_Resample, since
        ' Save is called on it next.
        Dim outImage As Image = Nothing

        'resample the image
        Image_Resample(inpImage, outImage, newWidth, newHeight, newDPIx, newDPIy)

        'save the output image
        outImageStream = New MemoryStream()
        ' After Save the new stream's position sits at the end of the written bytes, so a reader
        ' has to seek back to 0 first.
        outImage.Save(outImageStream, outFormat)
        ' Both images are disposed once the encoded bytes are in the output stream; only
        ' outImageStream carries the result back.
        outImage.Dispose()
        inpImage.Dispose()

    End Sub

End Module
