Imports System.Windows.Forms

Namespace cyrevan.utils
    Public Class HelpUtils
        ''' <summary>Opens a help file (.chm), at a topic if one is given.</summary>
        Public Shared Sub ShowThisHelpFile(helpFile As String, parent As Control, topic As String)
            If String.IsNullOrEmpty(topic) Then
                Help.ShowHelp(parent, helpFile)
            Else
                Help.ShowHelp(parent, helpFile, topic)
            End If
        End Sub
    End Class
End Namespace
