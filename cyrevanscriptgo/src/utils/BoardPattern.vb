' Parses tab-separated key/value text into a BoardPattern holding twelve string settings.
' ScriptToLines splits the input into lines, and each non-empty line is matched by a leading key
' plus a tab. Everything after the first tab becomes that field's value. Unrecognized keys are
' ignored, and a field whose key never appears stays an empty string.
Imports cyrevan.script.common.ScriptUtils

Namespace utils
Public Class BoardPattern

    ''' <summary>
    ''' Every field starts as an empty string, so a field can only be Nothing if a caller sets it
    ''' that way.
    ''' </summary>
    Public os As String = String.Empty
    Public process As String = String.Empty
    Public id As String = String.Empty
    ''' <summary>
    ''' The brackets let the keyword Class serve as a field name.
    ''' </summary>
    Public [class] As String = String.Empty
    Public bounds As String = String.Empty
    Public backgroundcolor As String = String.Empty
    Public darkblue As String = String.Empty
    Public darkgreen As String = String.Empty
    Public brightblue As String = String.Empty
    Public brightgreen As String = String.Empty
    Public horilines As String = String.Empty
    Public vertlines As String = String.Empty

    Public Shared Function Parse(ByVal s As String) As BoardPattern
        Dim res As New BoardPattern
        Dim lines As String() = ScriptToLines(s)
        For Each line As String In lines
            If Not String.IsNullOrEmpty(line) Then
                ' The tab is part of each match, so a line keyed "idx" does not fill id.
                If line.StartsWith("os" & vbTab) Then
                    ' Only the first tab splits key from value, so "bounds", tab, "1", tab, "2"
                    ' stores "1", tab, "2".
                    res.os = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("process" & vbTab) Then
                    res.process = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("id" & vbTab) Then
                    res.id = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("class" & vbTab) Then
                    res.class = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("bounds" & vbTab) Then
                    res.bounds = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("backgroundcolor" & vbTab) Then
                    res.backgroundcolor = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("darkblue" & vbTab) Then
                    res.darkblue = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("darkgreen" & vbTab) Then
                    res.darkgreen = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("brightblue" & vbTab) Then
                    res.brightblue = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("brightgreen" & vbTab) Then
                    res.brightgreen = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("horilines" & vbTab) Then
                    res.horilines = line.Substring(line.IndexOf(vbTab) + 1)
                ElseIf line.StartsWith("vertlines" & vbTab) Then
                    res.vertlines = line.Substring(line.IndexOf(vbTab) + 1)
                End If
            End If
        Next
        ' If a key repeats, its last line wins, because each match overwrites the field.
        Return res
    End Function

End Class
End Namespace
