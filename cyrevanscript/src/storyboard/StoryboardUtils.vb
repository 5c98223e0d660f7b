Imports System.IO
Imports System.Text

Namespace cyrevan.storyboard
    ''' <summary>Something shown for a script line in a run's storyboard, such as a picture.</summary>
    Public Class StoryboardItem
        ''' <summary>The 0-based index of the script line in its file.</summary>
        Public LineNumber As Integer
        Public Type As String
        ''' <summary>The item's file, relative to the storyboard folder.</summary>
        Public Url As String
    End Class

    Public Class StoryboardUtils
        ''' <summary>The file in a storyboard folder that lists its items, one a line.</summary>
        Private Const StoryboardFileName As String = "storyboard.txt"

        ''' <summary>
        ''' Adds the item to the storyboard of the folder, as a line "LineNumber TAB Type TAB Url"
        ''' of its storyboard.txt.
        ''' </summary>
        Public Shared Sub SaveScriptLineStoryboardItem(item As StoryboardItem, folder As String)
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, StoryboardFileName),
                               item.LineNumber & vbTab & item.Type & vbTab & item.Url & Environment.NewLine, New UTF8Encoding(False))
        End Sub
    End Class
End Namespace
