Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace cyrevan.script.common
    ''' <summary>
    ''' Text helpers of the script language. "Script quoting" is double quotes; a separator inside
    ''' quotes, parentheses, braces or brackets does not split.
    ''' </summary>
    Public Class ScriptUtils

        ''' <summary>The lines of a UTF-8 script file (a byte-order mark is allowed), blank ones kept.</summary>
        Public Shared Function ScriptFileToLines(path As String) As String()
            Return ScriptToLines(File.ReadAllText(path, Encoding.UTF8))
        End Function

        Public Shared Function ScriptToLines(s As String) As String()
            Return s.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
        End Function

        ''' <summary>
        ''' Finds the first of lines(start) .. lines(start + count - 1) that, trimmed, starts with
        ''' the directive, and sets foundAt to its index.
        ''' </summary>
        Public Shared Function FindCodeLine(lines As String(), start As Integer, count As Integer, directive As String, ByRef foundAt As Integer) As Boolean
            For i As Integer = start To Math.Min(start + count, lines.Length) - 1
                If lines(i).Trim().StartsWith(directive) Then
                    foundAt = i
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Splits s at each separator that stands outside quotes and brackets.</summary>
        Public Shared Function ScriptSplit2(s As String, separator As String) As String()
            Dim parts As New List(Of String)
            Dim begin As Integer = 0
            Dim i As Integer = ScriptIndexOfOp2(s, separator, 0)
            While i <> -1
                parts.Add(s.Substring(begin, i - begin))
                begin = i + separator.Length
                i = ScriptIndexOfOp2(s, separator, begin)
            End While
            parts.Add(s.Substring(begin))
            Return parts.ToArray()
        End Function

        ''' <summary>The first op at or after start that stands outside quotes, or -1.</summary>
        Public Shared Function ScriptIndexOfOp(s As String, op As Char, start As Integer) As Integer
            Dim inQuotes As Boolean = False
            For i As Integer = start To s.Length - 1
                If s(i) = op AndAlso Not inQuotes Then
                    Return i
                End If
                If s(i) = """"c Then
                    inQuotes = Not inQuotes
                End If
            Next
            Return -1
        End Function

        ''' <summary>The last op at or after start that stands outside quotes, or -1.</summary>
        Public Shared Function ScriptLastIndexOfOp2(s As String, op As String, start As Integer) As Integer
            Dim found As Integer = -1
            Dim inQuotes As Boolean = False
            For i As Integer = start To s.Length - 1
                If Not inQuotes AndAlso String.CompareOrdinal(s, i, op, 0, op.Length) = 0 Then
                    found = i
                End If
                If s(i) = """"c Then
                    inQuotes = Not inQuotes
                End If
            Next
            Return found
        End Function

        ''' <summary>The first op at or after start outside quotes and brackets, or -1.</summary>
        Private Shared Function ScriptIndexOfOp2(s As String, op As String, start As Integer) As Integer
            Dim inQuotes As Boolean = False
            Dim depth As Integer = 0
            For i As Integer = start To s.Length - 1
                Dim c As Char = s(i)
                If Not inQuotes AndAlso depth = 0 AndAlso String.CompareOrdinal(s, i, op, 0, op.Length) = 0 Then
                    Return i
                End If
                If c = """"c Then
                    inQuotes = Not inQuotes
                ElseIf Not inQuotes AndAlso "({[".IndexOf(c) >= 0 Then
                    depth += 1
                ElseIf Not inQuotes AndAlso ")}]".IndexOf(c) >= 0 AndAlso depth > 0 Then
                    depth -= 1
                End If
            Next
            Return -1
        End Function

        Public Shared Function DoubleQuotes(s As String) As String
            Return """" & s & """"
        End Function

        ''' <summary>s without the double quotes around it, if it has them.</summary>
        Public Shared Function UndoubleQuotes(s As String) As String
            If s IsNot Nothing AndAlso s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then
                Return s.Substring(1, s.Length - 2)
            End If
            Return s
        End Function

        ''' <summary>True when s is a JSON object literal "{...}".</summary>
        Public Shared Function JsonObjectBracketed(s As String) As Boolean
            If String.IsNullOrEmpty(s) Then
                Return False
            End If
            Dim t As String = s.Trim()
            Return t.StartsWith("{") AndAlso t.EndsWith("}")
        End Function

        ''' <summary>The MD5 hash of a file's bytes as lower-case hex.</summary>
        Public Shared Function HashFileMD5(path As String) As String
            Using md5 As MD5 = MD5.Create(), stream As FileStream = File.OpenRead(path)
                Return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        ''' <summary>Replaces prefix + NAME + suffix with the environment variable NAME, where it is set.</summary>
        Public Shared Function ReplaceEnvVariables(s As String, prefix As String, suffix As String) As String
            Return ReplaceVariables(s, prefix, suffix, AddressOf Environment.GetEnvironmentVariable)
        End Function

        ''' <summary>Replaces prefix + name + suffix with the value of the scope's variable name, where it is set.</summary>
        Public Shared Function ReplaceMetaVariables(scope As Scope, s As String, prefix As String, suffix As String) As String
            Return ReplaceVariables(s, prefix, suffix,
                Function(name)
                    Dim r As Result = scope.RootScope.FindVariable(name)
                    Return If(r Is Nothing, Nothing, r.ToString())
                End Function)
        End Function

        Private Shared Function ReplaceVariables(s As String, prefix As String, suffix As String, lookup As Func(Of String, String)) As String
            If String.IsNullOrEmpty(s) Then
                Return s
            End If
            Dim sb As New StringBuilder()
            Dim pos As Integer = 0
            Dim b As Integer = s.IndexOf(prefix, StringComparison.Ordinal)
            While b <> -1
                Dim e As Integer = s.IndexOf(suffix, b + prefix.Length, StringComparison.Ordinal)
                If e = -1 Then
                    Exit While
                End If
                Dim value As String = lookup(s.Substring(b + prefix.Length, e - b - prefix.Length))
                If value Is Nothing Then
                    ' Not a variable: keep the prefix and look again after it.
                    sb.Append(s, pos, b + prefix.Length - pos)
                    pos = b + prefix.Length
                Else
                    sb.Append(s, pos, b - pos).Append(value)
                    pos = e + suffix.Length
                End If
                b = s.IndexOf(prefix, pos, StringComparison.Ordinal)
            End While
            Return sb.Append(s, pos, s.Length - pos).ToString()
        End Function
    End Class
End Namespace
