Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace utils
    ''' <summary>
    ''' Conversions between bitmaps and the packed pixel buffers the board reading works on: 4 bytes
    ''' a pixel in the order B, G, R, A, rows one after the other with no padding.
    ''' </summary>
    Public Class BitmapUtils

        ''' <summary>
        ''' A width x height 32-bit bitmap holding the pixels of bytes (B, G, R, A each, width * 4
        ''' bytes a row).
        ''' </summary>
        Public Shared Function BitmapFromBytes(ByVal width As Integer, ByVal height As Integer, ByVal bytes As Byte()) As Bitmap
            Dim bmp As New Bitmap(width, height, PixelFormat.Format32bppArgb)
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Try
                For y As Integer = 0 To height - 1
                    Marshal.Copy(bytes, y * width * 4, IntPtr.Add(data.Scan0, y * data.Stride), width * 4)
                Next
            Finally
                bmp.UnlockBits(data)
            End Try
            Return bmp
        End Function

        ''' <summary>The pixels of bmp as B, G, R, A bytes, width * 4 bytes a row.</summary>
        Friend Shared Function BytesFromBitmap(ByVal bmp As Bitmap) As Byte()
            Dim width As Integer = bmp.Width
            Dim height As Integer = bmp.Height
            Dim bytes(width * height * 4 - 1) As Byte
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                For y As Integer = 0 To height - 1
                    Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), bytes, y * width * 4, width * 4)
                Next
            Finally
                bmp.UnlockBits(data)
            End Try
            Return bytes
        End Function

    End Class
End Namespace
