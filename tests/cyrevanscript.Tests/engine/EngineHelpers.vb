Imports System.ComponentModel.Composition
Imports System.IO
Imports cyrevan.core
Imports cyrevan.script
Imports cyrevan.script.common

''' <summary>Runs script text through ScriptExecutor and records what the engine logs.</summary>
Public Class ScriptRun
    Implements IScriptLog

    ''' <summary>
    ''' Holds one string per Debug, Info, Warn, Error, Fatal or Progress entry, in arrival order,
    ''' made of the level word and the message with the category dropped. Misc and Performance
    ''' entries are never added.
    ''' </summary>
    Public ReadOnly Entries As New List(Of String)
    ''' <summary>
    ''' Filled only by progress entries, as pairs of the entry's file line number and "category
    ''' message".
    ''' </summary>
    Public ReadOnly Progress As New List(Of Tuple(Of Integer, String))
    ''' <summary>
    ''' Set by Run from the executor's return value. It stays Nothing if execution throws, because
    ''' the Finally block cleans up but does not catch, so the exception leaves Run.
    ''' </summary>
    Public Result As Result
    ''' <summary>Called on every progress entry, before the line runs.</summary>
    Public OnProgress As Action(Of String)

    ''' <summary>
    ''' The script text is written to a temp file named after the given name, or after a new GUID in
    ''' "N" form (32 hex digits, no hyphens), plus ".uia". Given the same name, two runs use the
    ''' same path, and the later run overwrites the file.
    ''' </summary>
    Public Shared Function Run(text As String, Optional json As String = Nothing, Optional onProgress As Action(Of String) = Nothing, Optional name As String = Nothing) As ScriptRun
        Dim file As String = Path.Combine(Path.GetTempPath(), If(name, Guid.NewGuid().ToString("N")) & ".uia")
        IO.File.WriteAllText(file, text)
        Dim log As New ScriptRun() With {.OnProgress = onProgress}
        ' Registration covers only this execution. The Finally block removes the log and deletes
        ' the temp file even if execution throws, so later runs never add entries to this
        ' instance.
        LogManager.Instance.AddScriptLog(log)
        Try
            ' Without json, the file alone is executed. With json, the text is first parsed by
            ' JsonObject.ParseJson and passed in along with the file, so invalid JSON throws
            ' before any script runs.
            If json Is Nothing Then
                log.Result = ScriptExecutor.ExecuteScriptFile(file, False)
            Else
                log.Result = ScriptExecutor.ExecuteScriptJsonFile(JsonObject.ParseJson(json), file, False)
            End If
        Finally
            LogManager.Instance.RemoveScriptLog(log)
            IO.File.Delete(file)
        End Try
        Return log
    End Function

    Public Property LogLevel As IScriptLog.LogLevels = CType(&H1FFF, IScriptLog.LogLevels) Implements IScriptLog.LogLevel
    Public Property Enabled As Boolean = True Implements IScriptLog.Enabled
    Public ReadOnly Property LogPerformance As Boolean = False Implements IScriptLog.LogPerformance
    Public ReadOnly Property Name As String = "test" Implements IScriptLog.Name
    Public ReadOnly Property Role As String = "test" Implements IScriptLog.Role

    Public Sub ClearLogs() Implements IScriptLog.ClearLogs
    End Sub
    Public Sub Debug(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Debug
        Entries.Add("DEBUG " & sMessage)
    End Sub
    Public Sub Info(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Info
        Entries.Add("INFO " & sMessage)
    End Sub
    Public Sub Warn(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Warn
        Entries.Add("WARN " & sMessage)
    End Sub
    Public Sub [Error](instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Error
        Entries.Add("ERROR " & sMessage)
    End Sub
    Public Sub Fatal(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Fatal
        Entries.Add("FATAL " & sMessage)
    End Sub
    Public Sub Progress1(instanceId As Integer, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String) Implements IScriptLog.Progress
        Entries.Add("PROGRESS " & sMessage)
        Progress.Add(Tuple.Create(iFileLineNumber, sCategory & " " & sMessage))
        If OnProgress IsNot Nothing Then OnProgress(sMessage)
    End Sub
    ''' <summary>
    ''' Misc and Performance entries are discarded, so tests cannot assert on them.
    ''' </summary>
    Public Sub Misc(sType As String, infos As IDictionary(Of String, Object)) Implements IScriptLog.Misc
    End Sub
    Public Sub Performance(scope As Integer, depth As Integer, typeName As String, instanceId As Integer, methodName As String, tick As Long, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sMessage As String, Optional hint As IScriptLog.LogHintEnum = IScriptLog.LogHintEnum.LOG_HINT_FIRST, Optional retryCount As Integer = 0) Implements IScriptLog.Performance
    End Sub
End Class

''' <summary>Test command Echo(...): the arguments as the resolver receives them, joined by "|".</summary>
<Export(GetType(IElementResolver))>
Public Class EchoTestResolver
    Inherits AbstractElementResolver

    ''' <summary>
    ''' Registers the resolver's only action. Because of the Export attribute, the resolver is
    ''' published as an IElementResolver.
    ''' </summary>
    Protected Overrides Sub InitializeMetadata()
        _actions.Add(New EchoAction())
    End Sub
    Public Overrides ReadOnly Property Name As String = "Echo"
    Public Overrides ReadOnly Property TypeId As String = "test.echo"
    Public Overrides ReadOnly Property SubjectTypeIds As String = EmptyType.Id
    Public Overrides ReadOnly Property ResultTypeIds As String = StringType.Id

    Private Class EchoAction
        Inherits ElementResolverAction
        Public Sub New()
            ' "any" with AnyParams, and CanHandle returning True, means the action takes any
            ' number of arguments. The subject must be of the empty type, and the result is a
            ' string.
            MyBase.New("any", ResolverActionAttributes.AnyParams, EmptyType.Id, StringType.Id)
        End Sub
        Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
            Return True
        End Function
        Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
            ' String.Join converts each argument to text and separates the texts with "|". Two
            ' arguments received as 1 and "a" give "1|a". Setting resolved alongside result is the
            ' same pattern the size actions below follow.
            accessor.result = StringType.Result(String.Join("|", accessor.params))
            accessor.resolved = True
            Return accessor.result
        End Function
    End Class
End Class

''' <summary>
''' Test command Size: on a string, its length; on an integer, the integer doubled. The
''' integer form declines an argument, so that Size(1) after an integer is unresolved.
''' </summary>
<Export(GetType(IElementResolver))>
Public Class StringSizeTestResolver
    Inherits AbstractElementResolver

    Protected Overrides Sub InitializeMetadata()
        _actions.Add(New SizeAction())
    End Sub
    Public Overrides ReadOnly Property Name As String = "Size"
    Public Overrides ReadOnly Property TypeId As String = "test.stringsize"
    Public Overrides ReadOnly Property SubjectTypeIds As String = BooleanType.Id & ", " & StringType.Id
    Public Overrides ReadOnly Property ResultTypeIds As String = IntegerType.Id

    Private Class SizeAction
        Inherits ElementResolverAction
        Public Sub New()
            ' Declared for a string subject with no parameters, returning an integer.
            MyBase.New("noparam", ResolverActionAttributes.NoParams, StringType.Id, IntegerType.Id)
        End Sub
        Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
            ' Declines whenever arguments are present, so with arguments the engine gets no result
            ' from this action.
            Return accessor.Has0Params
        End Function
        Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
            ' The previous element's value is converted with CStr, and its character count becomes
            ' the result. A subject "abc" yields 3.
            accessor.result = IntegerType.Result(CStr(accessor.prev.result.Val).Length)
            accessor.resolved = True
            Return accessor.result
        End Function
    End Class
End Class

''' <summary>
''' The integer counterpart of the string-size resolver. It has its own type id, an integer subject,
''' and the lowercase name "size".
''' </summary>
<Export(GetType(IElementResolver))>
Public Class IntegerSizeTestResolver
    Inherits AbstractElementResolver

    Protected Overrides Sub InitializeMetadata()
        _actions.Add(New DoubleAction())
    End Sub
    Public Overrides ReadOnly Property Name As String = "size"
    Public Overrides ReadOnly Property TypeId As String = "test.integersize"
    Public Overrides ReadOnly Property SubjectTypeIds As String = IntegerType.Id
    Public Overrides ReadOnly Property ResultTypeIds As String = IntegerType.Id

    Private Class DoubleAction
        Inherits ElementResolverAction
        Public Sub New()
            MyBase.New("noparam", ResolverActionAttributes.NoParams, IntegerType.Id, IntegerType.Id)
        End Sub
        Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
            Return accessor.Has0Params
        End Function
        Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
            ' The previous value is converted with CInt and doubled, so 21 yields 42. Under VB's
            ' default integer overflow checking, a value above Integer.MaxValue / 2 throws an
            ' OverflowException instead of wrapping.
            accessor.result = IntegerType.Result(CInt(accessor.prev.result.Val) * 2)
            accessor.resolved = True
            Return accessor.result
        End Function
    End Class
End Class
