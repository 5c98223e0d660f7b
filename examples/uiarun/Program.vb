Imports cyrevan.core
Imports cyrevan.script

''' <summary>
''' Does the script host's part: runs the .uia file named on the command line with the plug-ins
''' in this program's folder, and prints every entry the engine logs.
''' </summary>
Module Program
    ''' <summary>
    ''' Main's exit code tells the caller how the run went: 2 when there is not exactly one
    ''' argument, 0 when the engine's result reports Success, and 1 otherwise. For example, "uiarun
    ''' a.uia b.uia" prints the usage line to standard error and returns 2.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: uiarun <script.uia>")
            Return 2
        End If
        ' The console log is registered before the script starts, so entries from the whole run
        ' reach it. It is never removed, because the process ends right after the run.
        LogManager.Instance.AddScriptLog(New ConsoleLog())
        Return If(ScriptExecutor.ExecuteScriptFile(args(0), False).Success, 0, 1)
    End Function

    ''' <summary>Prints each log entry as "LEVEL category: message".</summary>
    Private Class ConsoleLog
        Implements IScriptLog

        Public Property LogLevel As IScriptLog.LogLevels = CType(&H1FFF, IScriptLog.LogLevels) Implements IScriptLog.LogLevel
        Public Property Enabled As Boolean = True Implements IScriptLog.Enabled

        ''' <summary>
        ''' Always False. If the engine still calls Performance, that method prints the entry
        ''' anyway.
        ''' </summary>
        Public ReadOnly Property LogPerformance As Boolean Implements IScriptLog.LogPerformance
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IScriptLog.Name
            Get
                Return "Console"
            End Get
        End Property

        Public ReadOnly Property Role As String Implements IScriptLog.Role
            Get
                Return "Prints the log to the console"
            End Get
        End Property

        ''' <summary>
        ''' Composite formatting prints a null category or message as empty text. A warning with
        ''' category "io" and message "late" becomes "WARN io: late".
        ''' </summary>
        Private Sub Print(level As String, category As String, message As String)
            Console.WriteLine("{0} {1}: {2}", level, category, message)
        End Sub

        ''' <summary>
        ''' This and the following level methods ignore the instance id, tick and line and file
        ''' positions. Each prints only its level word, the category and the message.
        ''' </summary>
        Public Sub Debug(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Debug
            Print("DEBUG", sCategory, sMessage)
        End Sub

        Public Sub Info(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Info
            Print("INFO", sCategory, sMessage)
        End Sub

        Public Sub Warn(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Warn
            Print("WARN", sCategory, sMessage)
        End Sub

        Public Sub [Error](instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Error
            Print("ERROR", sCategory, sMessage)
        End Sub

        Public Sub Fatal(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Fatal
            Print("FATAL", sCategory, sMessage)
        End Sub

        Public Sub Progress(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Progress
            Print("PROGRESS", sCategory, sMessage)
        End Sub

        ''' <summary>
        ''' Each pair becomes "key=value", and the pairs are joined with ", ". Convert.ToString
        ''' turns a null value into empty text, so {a=1, b=Nothing} with type "t" prints "MISC t:
        ''' a=1, b=".
        ''' </summary>
        Public Sub Misc(sType As String, infos As IDictionary(Of String, Object)) Implements IScriptLog.Misc
            Print("MISC", sType, String.Join(", ", infos.Select(Function(kv) kv.Key & "=" & Convert.ToString(kv.Value))))
        End Sub

        ''' <summary>
        ''' The category slot holds "typeName.methodName", for example "Button.Click". The scope,
        ''' depth, hint and retry count are not printed.
        ''' </summary>
        Public Sub Performance(scope As Integer, depth As Integer, typeName As String, instanceId As Integer, methodName As String, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sMessage As String, Optional hint As IScriptLog.LogHintEnum = IScriptLog.LogHintEnum.LOG_HINT_FIRST, Optional retryCount As Integer = 0) Implements IScriptLog.Performance
            Print("PERF", typeName & "." & methodName, sMessage)
        End Sub

        ''' <summary>
        ''' There is nothing to clear, since each entry goes straight to the console.
        ''' </summary>
        Public Sub ClearLogs() Implements IScriptLog.ClearLogs
        End Sub
    End Class
End Module
