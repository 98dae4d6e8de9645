' The renderer's parts that load under Mono: the bar code bounds (modBarcodes) and the Data Matrix
' stand-in, whose symbols ZXing reads back.
Imports System.Collections.Generic
Imports System.Drawing
Imports DataMatrix.net

Public Class RenderTests

    <Fact>
    Public Sub BarCodeBounds_SpanAllBars_AndEmptyListIsZero()
        Dim bars As New List(Of RectangleF) From {New RectangleF(10, 5, 2, 30), New RectangleF(-4, 8, 3, 40), New RectangleF(20, 2, 1.5F, 20)}
        Dim pMin As PointF, pMax As PointF
        modBarcodes.BarCode_Rectangles_GetBounds(bars, pMin, pMax)
        Assert.Equal(New PointF(-4, 2), pMin)
        Assert.Equal(New PointF(21.5F, 48), pMax)

        modBarcodes.BarCode_Rectangles_GetBounds(New List(Of RectangleF), pMin, pMax)
        Assert.Equal(PointF.Empty, pMin)
        Assert.Equal(PointF.Empty, pMax)
    End Sub

    Private Shared Function ReadDataMatrix(bmp As Bitmap) As String
        Dim reader As New ZXing.BarcodeReader()
        reader.Options.PossibleFormats = New List(Of ZXing.BarcodeFormat) From {ZXing.BarcodeFormat.DATA_MATRIX}
        reader.Options.PureBarcode = True
        Dim result = reader.Decode(bmp)
        Return If(result Is Nothing, Nothing, result.Text)
    End Function

    <Fact>
    Public Sub DataMatrix_SquareAuto_EncodesString_ZXingReadsItBack()
        Dim options As New DmtxImageEncoderOptions With {.ModuleSize = 4, .MarginSize = 8, .SizeIdx = DmtxSymbolSize.DmtxSymbolSquareAuto}
        Using bmp = New DmtxImageEncoder().EncodeImage("AFP 0123456789", options)
            ' the smallest square for 14 characters (12 codewords) is 16x16 modules
            Assert.Equal(16 * 4 + 16, bmp.Width)
            Assert.Equal(bmp.Width, bmp.Height)
            Assert.Equal("AFP 0123456789", ReadDataMatrix(bmp))
        End Using
    End Sub

    <Fact>
    Public Sub DataMatrix_FixedRectangle_IsRowsByColumns()
        Dim options As New DmtxImageEncoderOptions With {.ModuleSize = 3, .MarginSize = 6, .SizeIdx = DmtxSymbolSize.DmtxSymbol12x26}
        Using bmp = New DmtxImageEncoder().EncodeImage("PAGE 7", options)
            Assert.Equal(26 * 3 + 12, bmp.Width)
            Assert.Equal(12 * 3 + 12, bmp.Height)
            Assert.Equal("PAGE 7", ReadDataMatrix(bmp))
        End Using
    End Sub

    <Fact>
    Public Sub DataMatrix_DataTooLongForFixedSize_Throws()
        ' the renderer catches this and draws the bar code as unsupported
        Dim options As New DmtxImageEncoderOptions With {.ModuleSize = 2, .MarginSize = 0, .SizeIdx = DmtxSymbolSize.DmtxSymbol10x10}
        Assert.ThrowsAny(Of Exception)(Function() New DmtxImageEncoder().EncodeImage("THIS TEXT IS FAR TOO LONG FOR TEN BY TEN", options))
    End Sub

End Class
