' Stand-in for the DataMatrix.net encoder (namespace DataMatrix.net), which is not to be had on
' these machines. Only the members that AFPexplorer calls: the encoder options (module size,
' margin, symbol size) and EncodeImage, which draws the Data Matrix symbol of a string. The symbol
' itself (ECC 200 encoding and error correction) is made by the served package ZXing.Net.
Imports System.Collections.Generic
Imports System.Drawing
Imports ZXing
Imports ZXing.Datamatrix
Imports ZXing.Datamatrix.Encoder

Namespace DataMatrix.net

    ''' <summary>
    ''' Data Matrix symbol sizes, rows x columns; SquareAuto picks the smallest square that holds
    ''' the data.
    ''' </summary>
    Public Enum DmtxSymbolSize
        DmtxSymbolSquareAuto = -2
        DmtxSymbol10x10 = 0
        DmtxSymbol12x12
        DmtxSymbol14x14
        DmtxSymbol16x16
        DmtxSymbol18x18
        DmtxSymbol20x20
        DmtxSymbol22x22
        DmtxSymbol24x24
        DmtxSymbol26x26
        DmtxSymbol32x32
        DmtxSymbol36x36
        DmtxSymbol40x40
        DmtxSymbol44x44
        DmtxSymbol48x48
        DmtxSymbol52x52
        DmtxSymbol64x64
        DmtxSymbol72x72
        DmtxSymbol80x80
        DmtxSymbol88x88
        DmtxSymbol96x96
        DmtxSymbol104x104
        DmtxSymbol120x120
        DmtxSymbol132x132
        DmtxSymbol144x144
        DmtxSymbol8x18
        DmtxSymbol8x32
        DmtxSymbol12x26
        DmtxSymbol12x36
        DmtxSymbol16x36
        DmtxSymbol16x48
    End Enum

    Public Class DmtxImageEncoderOptions
        ''' <summary>Pixels per module (one cell of the symbol).</summary>
        Public Property ModuleSize As Integer = 5
        ''' <summary>White pixels around the symbol.</summary>
        Public Property MarginSize As Integer = 10
        Public Property SizeIdx As DmtxSymbolSize = DmtxSymbolSize.DmtxSymbolSquareAuto
    End Class

    Public Class DmtxImageEncoder

        ''' <summary>
        ''' Returns a new bitmap of the Data Matrix symbol for val: black modules of ModuleSize
        ''' pixels on white, MarginSize pixels of white around it. Throws when val does not fit the
        ''' symbol size asked for.
        ''' </summary>
        Public Function EncodeImage(ByVal val As String, ByVal options As DmtxImageEncoderOptions) As Bitmap
            Dim hints As New Dictionary(Of EncodeHintType, Object)
            hints(EncodeHintType.DATA_MATRIX_SHAPE) = SymbolShapeHint.FORCE_SQUARE
            If options.SizeIdx <> DmtxSymbolSize.DmtxSymbolSquareAuto Then
                ' the name gives rows, then columns
                Dim sizeParts() As String = options.SizeIdx.ToString().Substring("DmtxSymbol".Length).Split("x"c)
                Dim symbolSize As New Dimension(Integer.Parse(sizeParts(1)), Integer.Parse(sizeParts(0)))
                If sizeParts(0) <> sizeParts(1) Then hints(EncodeHintType.DATA_MATRIX_SHAPE) = SymbolShapeHint.FORCE_RECTANGLE
                hints(EncodeHintType.MIN_SIZE) = symbolSize
                hints(EncodeHintType.MAX_SIZE) = symbolSize
            End If
            Dim symbol As Common.BitMatrix = New DataMatrixWriter().encode(val, BarcodeFormat.DATA_MATRIX, 0, 0, hints)

            Dim moduleSize As Integer = Math.Max(1, options.ModuleSize)
            Dim margin As Integer = Math.Max(0, options.MarginSize)
            Dim symbolBmp As New Bitmap(symbol.Width * moduleSize + 2 * margin, symbol.Height * moduleSize + 2 * margin)
            Using g As Graphics = Graphics.FromImage(symbolBmp)
                g.Clear(Color.White)
                For y As Integer = 0 To symbol.Height - 1
                    For x As Integer = 0 To symbol.Width - 1
                        If symbol(x, y) Then g.FillRectangle(Brushes.Black, margin + x * moduleSize, margin + y * moduleSize, moduleSize, moduleSize)
                    Next
                Next
            End Using
            Return symbolBmp
        End Function

    End Class

End Namespace
