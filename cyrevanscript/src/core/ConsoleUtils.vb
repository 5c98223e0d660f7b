Namespace cyrevan.core
    Public Class ConsoleUtils
        ''' <summary>
        ''' Starts a command line, program then arguments (the program may be quoted), through the
        ''' shell, and does not wait for it.
        ''' </summary>
        Public Shared Sub ShellStartApplication(commandLine As String)
            Dim line As String = commandLine.Trim()
            Dim split As Integer
            If line.StartsWith("""") Then
                split = line.IndexOf(""""c, 1) + 1
            Else
                split = line.IndexOf(" "c)
            End If
            If split <= 0 Then
                split = line.Length
            End If
            Dim info As New ProcessStartInfo(line.Substring(0, split).Trim(""""c), line.Substring(split).Trim())
            info.UseShellExecute = True
            Process.Start(info)
        End Sub
    End Class
End Namespace
