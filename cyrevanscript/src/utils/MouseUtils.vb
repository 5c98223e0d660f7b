Imports System.Runtime.InteropServices

Namespace cyrevan.utils
    ''' <summary>The cursor and left clicks at screen points, through user32 (under Mono: stubs/user32).</summary>
    Public Class MouseUtils
        Private Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
        Private Const MOUSEEVENTF_LEFTUP As Integer = &H4

        <StructLayout(LayoutKind.Sequential)>
        Private Structure NativePoint
            Public X As Integer
            Public Y As Integer
        End Structure

        <DllImport("user32.dll")>
        Private Shared Function SetCursorPos(x As Integer, y As Integer) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Function GetCursorPos(ByRef point As NativePoint) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Sub mouse_event(dwFlags As Integer, dx As Integer, dy As Integer, dwData As Integer, dwExtraInfo As IntPtr)
        End Sub

        ''' <summary>Moves the cursor to the screen point and presses and releases the left button there.</summary>
        Public Shared Sub Click(x As Integer, y As Integer)
            SetCursorPos(x, y)
            mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, IntPtr.Zero)
            mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, IntPtr.Zero)
        End Sub

        ''' <summary>The cursor's screen position.</summary>
        Public Shared Function GetCursorPosition() As Point
            Dim p As NativePoint
            GetCursorPos(p)
            Return New Point(p.X, p.Y)
        End Function

        ''' <summary>Moves the cursor to the screen point.</summary>
        Public Shared Sub SetCursorPosition(x As Integer, y As Integer)
            SetCursorPos(x, y)
        End Sub
    End Class
End Namespace
