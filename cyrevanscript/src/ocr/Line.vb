Namespace cyrevan.ocr
    ''' <summary>A straight line segment found in an image, from A to B, in pixels.</summary>
    Public Class Line
        Public A As Point
        Public B As Point
    End Class
End Namespace
