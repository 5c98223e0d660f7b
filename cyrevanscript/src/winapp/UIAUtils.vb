Imports System.Drawing.Imaging
Imports System.IO

Namespace cyrevan.script.winapp
    Public Class UIAUtils
        ''' <summary>The name of the running process with that id, or String.Empty if there is none.</summary>
        Public Shared Function ProcessNameFromProcessID(pid As Integer) As String
            Try
                Using p As Process = Process.GetProcessById(pid)
                    Return p.ProcessName
                End Using
            Catch ex As ArgumentException
                Return String.Empty
            Catch ex As InvalidOperationException
                Return String.Empty
            End Try
        End Function

        ''' <summary>Saves the bitmap as a PNG file, creating its folder if needed.</summary>
        Public Shared Sub SaveBitmap_png(bmp As Bitmap, path As String)
            Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If
            bmp.Save(path, ImageFormat.Png)
        End Sub
    End Class
End Namespace
