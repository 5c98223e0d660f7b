Imports System.Windows.Automation
Imports cyrevan.script.common

Namespace cyrevan.script.winapp
    ''' <summary>Reads desktop application elements for a script line.</summary>
    Public Class UIAResolver
        Private ReadOnly m_scope As Scope
        Private ReadOnly m_context As ElementContext

        Public Sub New(scope As Scope, context As ElementContext)
            m_scope = scope
            m_context = context
        End Sub

        ''' <summary>
        ''' The element's pixels as they are on the screen now, or Nothing when it has no area.
        ''' Throws ElementNotAvailableException when the element is gone.
        ''' </summary>
        Public Function AutoElementSnapAnImage(e As AutomationElement) As Bitmap
            Dim bounds As System.Windows.Rect = e.Current.BoundingRectangle
            If bounds.IsEmpty OrElse bounds.Width < 1 OrElse bounds.Height < 1 Then
                Return Nothing
            End If
            Dim rect As New Rectangle(CInt(bounds.Left), CInt(bounds.Top), CInt(bounds.Width), CInt(bounds.Height))
            Dim bmp As New Bitmap(rect.Width, rect.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(rect.Location, Point.Empty, rect.Size)
            End Using
            Return bmp
        End Function
    End Class
End Namespace
