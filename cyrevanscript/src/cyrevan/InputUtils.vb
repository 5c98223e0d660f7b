Imports System.Windows.Forms

Namespace cyrevan
    Public Class InputUtils
        ''' <summary>Lets the pending input and window messages be handled, e.g. a menu close, before going on.</summary>
        Public Shared Sub ProcessWait()
            Application.DoEvents()
        End Sub

        ''' <summary>Presses Ctrl+Alt+Q, the engine's abort key.</summary>
        Public Shared Sub SendKeysCtrlAltQ()
            SendKeys.SendWait("^%q")
        End Sub
    End Class
End Namespace
