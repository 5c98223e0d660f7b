Namespace cyrevan.core
    ''' <summary>
    ''' A receiver of what the engine logs while it runs a script. The engine calls every enabled
    ''' log registered with LogManager.
    ''' </summary>
    Public Interface IScriptLog
        <Flags>
        Enum LogLevels
            Debug = 1
            Info = 2
            Warn = 4
            [Error] = 8
            Fatal = 16
            Progress = 32
        End Enum

        Enum LogHintEnum
            LOG_HINT_FIRST = 0
        End Enum

        Property LogLevel As LogLevels
        ReadOnly Property LogPerformance As Boolean
        ReadOnly Property Name As String
        ReadOnly Property Role As String
        Property Enabled As Boolean

        Sub ClearLogs()
        Sub Debug(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
        Sub Info(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
        Sub Warn(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
        Sub [Error](instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
        Sub Fatal(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
        ''' <summary>
        ''' Category "major": a script line is about to run; sMessage is "&lt;1-based line number&gt;
        ''' &lt;line text&gt;" and iFileLineNumber its 0-based index in the file.
        ''' </summary>
        Sub Progress(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
        Sub Misc(sType As String, infos As IDictionary(Of String, Object))
        Sub Performance(scope As Integer, depth As Integer, typeName As String, instanceId As Integer, methodName As String, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sMessage As String, Optional hint As LogHintEnum = LogHintEnum.LOG_HINT_FIRST, Optional retryCount As Integer = 0)
    End Interface
End Namespace
