Imports System.Windows.Forms
Imports System.Windows.Input

Namespace cyrevan
    Public Class Win32Utils
        ''' <summary>The key of a WM_HOTKEY message: the high word of its lParam.</summary>
        Public Shared Function KeysFromMessage(m As Message) As Keys
            Return CType((m.LParam.ToInt64() >> 16) And &HFFFF, Keys)
        End Function

        ''' <summary>The modifiers of a WM_HOTKEY message: the low word of its lParam, whose MOD_ bits are ModifierKeys' own.</summary>
        Public Shared Function KeyModifiersFromMessage(m As Message) As ModifierKeys
            Return CType(m.LParam.ToInt64() And &HFFFF, ModifierKeys)
        End Function
    End Class
End Namespace
