Module modBarcodes

    ''' <summary>
    ''' Returns the corners of the smallest box that holds all the bar rectangles: retMin the
    ''' top-left (lowest X and Y), retMax the bottom-right (highest X + Width and Y + Height). An
    ''' empty list gives (0, 0) for both.
    ''' </summary>
    Public Sub BarCode_Rectangles_GetBounds(ByVal barRects As List(Of RectangleF), ByRef retMin As PointF, ByRef retMax As PointF)
        If barRects Is Nothing OrElse barRects.Count = 0 Then
            retMin = New PointF(0, 0)
            retMax = New PointF(0, 0)
            Exit Sub
        End If
        Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
        For Each barRect As RectangleF In barRects
            If barRect.Left < minX Then minX = barRect.Left
            If barRect.Top < minY Then minY = barRect.Top
            If barRect.Right > maxX Then maxX = barRect.Right
            If barRect.Bottom > maxY Then maxY = barRect.Bottom
        Next
        retMin = New PointF(minX, minY)
        retMax = New PointF(maxX, maxY)
    End Sub

End Module
