Namespace utils
    ''' <summary>Drawing on pictures of a board.</summary>
    Public Class GoBitmapUtils

        ''' <summary>
        ''' Draws number centred on board point pointIndex of bmp, a picture of the whole
        ''' bi.Element. onWhite picks dark text (for a white stone) instead of light text (for a
        ''' black stone); highlight draws it in red instead.
        ''' </summary>
        Public Shared Sub DrawNumber(ByVal bmp As Bitmap, ByVal bi As BoardInfo, ByVal onWhite As Boolean, ByVal pointIndex As Integer, ByVal number As Integer, ByVal highlight As Boolean)
            Dim bpi As BoardPointInfo = bi.BoardPointInfoByIndex(pointIndex)
            Dim centre As New PointF(bi.BoardRectangle.Left + bpi.cX, bi.BoardRectangle.Top + bpi.cY)
            Dim spacing As Double = Math.Max(Math.Min(bi.HorizontalLinesSpacing, bi.VerticalLinesSpacing), 8)
            Dim color As Color = If(highlight, Color.Red, If(onWhite, Color.Black, Color.White))
            Using g As Graphics = Graphics.FromImage(bmp),
                  font As New Font(FontFamily.GenericSansSerif, CSng(spacing * 0.45), FontStyle.Bold, GraphicsUnit.Pixel),
                  brush As New SolidBrush(color),
                  format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                g.DrawString(number.ToString(), font, brush, centre, format)
            End Using
        End Sub

    End Class
End Namespace
