Imports System.IO
Imports System.Windows.Automation

Namespace cyrevan.utils
    Public Class ElementUtils
        ''' <summary>
        ''' A name for files about the element, made of its name, else its automation id, else its
        ''' class name, with the characters a file name cannot hold replaced by "_".
        ''' </summary>
        Public Shared Function GenerateElementName(e As AutomationElement) As String
            Dim info As AutomationElement.AutomationElementInformation = e.Current
            Dim name As String = info.Name
            If String.IsNullOrWhiteSpace(name) Then name = info.AutomationId
            If String.IsNullOrWhiteSpace(name) Then name = info.ClassName
            If String.IsNullOrWhiteSpace(name) Then name = "element"
            Dim invalid As Char() = Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}).ToArray()
            Return New String(name.Trim().Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
        End Function

        ''' <summary>
        ''' fileName as it is when the folder holds no file of that name, else with a time stamp put
        ''' before its extension ("board_20240101_120000_000.png"), and a counter after it if that
        ''' name is taken too.
        ''' </summary>
        Public Shared Function EnsureUniqueFileName(fileName As String, folder As String) As String
            If Not File.Exists(Path.Combine(If(folder, String.Empty), fileName)) Then Return fileName
            Dim stem As String = Path.GetFileNameWithoutExtension(fileName) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff")
            Dim ext As String = Path.GetExtension(fileName)
            Dim unique As String = stem & ext
            Dim n As Integer = 1
            While File.Exists(Path.Combine(If(folder, String.Empty), unique))
                unique = stem & "_" & n & ext
                n += 1
            End While
            Return unique
        End Function
    End Class
End Namespace
