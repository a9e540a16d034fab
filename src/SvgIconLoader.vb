Imports Svg

Public Module SvgIconLoader
    ''' <summary>
    ''' Draws the SVG file at size x size pixels, with its currentColor parts in the given colour.
    ''' </summary>
    Public Function LoadBitmap(svgPath As String, size As Integer, color As Color) As Bitmap
        Dim document = SvgDocument.Open(svgPath)
        document.Color = New SvgColourServer(color)
        Return document.Draw(size, size)
    End Function
End Module
