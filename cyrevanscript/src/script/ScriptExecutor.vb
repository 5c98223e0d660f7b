Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports cyrevan.core
Imports cyrevan.script.common

Namespace cyrevan.script
    ''' <summary>
    ''' Runs .uia scripts: each non-blank line is reported to the script logs, and each statement
    ''' is resolved element by element through the resolvers that ResolverFactory composed.
    ''' </summary>
    Public Class ScriptExecutor
        ''' <summary>
        ''' Each run increments this shared counter through Interlocked, so every run gets a
        ''' distinct instanceId for all of its log entries, starting at 1.
        ''' </summary>
        Private Shared s_instanceCount As Integer
        Private Const WM_HOTKEY As Integer = &H312
        Private Const MOD_ALT As Integer = &H1
        Private Const MOD_CONTROL As Integer = &H2
        ''' <summary>
        ''' This id must match in RegisterHotKey, UnregisterHotKey and the wParam test in
        ''' OnThreadFilterMessage.
        ''' </summary>
        Private Const ABORT_HOTKEY_ID As Integer = &H7B00

        ''' <summary>
        ''' With hWnd IntPtr.Zero the hotkey belongs to the registering thread, and WM_HOTKEY is
        ''' posted to that thread's queue rather than to a window, which is why
        ''' ComponentDispatcher.ThreadFilterMessage is where it is caught.
        ''' </summary>
        <DllImport("user32.dll")>
        Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
        End Function

        ''' <summary>
        ''' Runs the file on the calling thread and returns the last statement's Result, or, when a
        ''' statement stops the run, a Result with Success False and the error text as Val.
        ''' runInBackground is kept for the callers' form; every caller passes False.
        ''' </summary>
        Public Shared Function ExecuteScriptFile(file As String, runInBackground As Boolean) As Result
            ' Nothing means no variables are set before the first line.
            Return ExecuteScriptJsonFile(Nothing, file, runInBackground)
        End Function

        ''' <summary>As ExecuteScriptFile, with each member of json stored first as a variable.</summary>
        Public Shared Function ExecuteScriptJsonFile(json As JsonObject, file As String, runInBackground As Boolean) As Result
            ' Each run gets a new Scope, so variables from one run are never seen by the next.
            Dim scope As New Scope()
            scope.ScriptLogStoryboardFolder = Path.Combine(MeUtils.AppConfigDirectory(), "storyboard")
            If json IsNot Nothing Then
                For Each member In json.Members()
                    ' These values are in the scope before any line runs, so both <%name%>
                    ' replacement and variable lookup in statements can use them.
                    scope.SetVariable(member.Key, member.Value)
                Next
            End If
            Return Run(New common.Script(file), scope)
        End Function

        Private Shared Function Run(script As common.Script, scope As Scope) As Result
            Dim logs As LogManager = LogManager.Instance
            Dim instanceId As Integer = Interlocked.Increment(s_instanceCount)
            ' The abort flag lives in the shared LogManager, so it is cleared here or an earlier
            ' abort would stop this run at its first line.
            logs.Aborted = False
            ' On a thread with a WPF dispatcher (the Bot's window), Ctrl+Alt+Q is the run's abort key,
            ' and the dispatcher's work above Background priority is done before each line.
            Dim uiDispatcher As Dispatcher = Dispatcher.FromThread(Thread.CurrentThread)
            ' AndAlso means registration is only tried on a dispatcher thread. If RegisterHotKey
            ' fails, for example because the key combination is already taken, the run goes on
            ' without an abort key.
            Dim hotKey As Boolean = uiDispatcher IsNot Nothing AndAlso RegisterHotKey(IntPtr.Zero, ABORT_HOTKEY_ID, MOD_CONTROL Or MOD_ALT, System.Windows.Forms.Keys.Q)
            If hotKey Then
                AddHandler ComponentDispatcher.ThreadFilterMessage, AddressOf OnThreadFilterMessage
            End If
            Try
                Return RunLines(script, scope, logs, instanceId, uiDispatcher)
            Finally
                ' Finally also covers early returns and exceptions; a hotkey left registered would
                ' make the next run's RegisterHotKey fail.
                If hotKey Then
                    RemoveHandler ComponentDispatcher.ThreadFilterMessage, AddressOf OnThreadFilterMessage
                    UnregisterHotKey(IntPtr.Zero, ABORT_HOTKEY_ID)
                End If
            End Try
        End Function

        Private Shared Function RunLines(script As common.Script, scope As Scope, logs As LogManager, instanceId As Integer, uiDispatcher As Dispatcher) As Result
            ' A script with no statement lines returns this empty result.
            Dim last As Result = EmptyType.Result()
            ' lineIndex counts every line visited, statements or not, while fileLine is the line's
            ' index in the file.
            Dim lineIndex As Integer = 0
            Dim node As LinkedListNode(Of ScriptLine) = script.Lines.First
            While node IsNot Nothing
                Dim line As ScriptLine = node.Value
                Dim fileLine As Integer = line.ScriptLineNumberInFile()
                If uiDispatcher IsNot Nothing Then
                    Dim frame As New DispatcherFrame()
                    uiDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf EndFrame), frame)
                    ' PushFrame runs a nested message loop until EndFrame, queued at Background
                    ' priority, ends it. Work of higher priority, including the posted WM_HOTKEY,
                    ' is handled first, which is how Aborted can become True during this
                    ' synchronous loop.
                    Dispatcher.PushFrame(frame)
                End If
                ' Abort is checked after the pump and before the line is logged or run, so the
                ' aborted line never executes.
                If logs.Aborted Then
                    ' The message is 1-based: a fileLine of 4 gives "5 aborted".
                    logs.Log(IScriptLog.LogLevels.Warn, instanceId, lineIndex, 0, fileLine, "aborted", (fileLine + 1) & " aborted")
                    Return New Result("aborted", False)
                End If
                ' Set before logging so a log called from Progress can read the current node.
                logs.CurrentScriptNode = node
                logs.Log(IScriptLog.LogLevels.Progress, instanceId, lineIndex, 0, fileLine, "major", (fileLine + 1) & " " & line.ScriptLineText)
                ' Non-statement lines are only reported and leave last unchanged.
                If line.IsStatement Then
                    Dim r As Result = Nothing
                    Dim failure As String = Nothing
                    Try
                        r = ExecuteStatement(scope, New ElementContext(node), line.ScriptLineText, failure)
                    Catch ex As Exception
                        ' An exception takes the same path as an unresolved element: its text
                        ' becomes "TypeName: message".
                        failure = ex.GetType().Name & ": " & ex.Message
                    End Try
                    If failure IsNot Nothing Then
                        logs.Log(IScriptLog.LogLevels.Error, instanceId, lineIndex, 0, fileLine, "statement", (fileLine + 1) & " " & line.ScriptLineText & ": " & failure)
                        ' The first failure ends the run; no later line runs.
                        Return New Result(failure, False)
                    End If
                    logs.Log(IScriptLog.LogLevels.Info, instanceId, lineIndex, 0, fileLine, "result", r.ToString())
                    last = r
                End If
                lineIndex += 1
                node = node.Next
            End While
            Return last
        End Function

        Private Shared Function EndFrame(frame As Object) As Object
            ' Clearing Continue makes the PushFrame in RunLines return.
            CType(frame, DispatcherFrame).Continue = False
            Return Nothing
        End Function

        ''' <summary>The WM_HOTKEY of the abort key, posted to the running thread, aborts the run.</summary>
        Private Shared Sub OnThreadFilterMessage(ByRef msg As MSG, ByRef handled As Boolean)
            ' For WM_HOTKEY, wParam carries the id given to RegisterHotKey.
            If msg.message = WM_HOTKEY AndAlso msg.wParam.ToInt32() = ABORT_HOTKEY_ID Then
                LogManager.Instance.Aborted = True
                ' Marking it handled stops the dispatcher from passing the message on.
                handled = True
            End If
        End Sub

        ''' <summary>
        ''' Runs "[variable =] element.element(...)...", after replacing &lt;%name%&gt; by variables.
        ''' An element that nothing resolves sets failure and gives Nothing.
        ''' </summary>
        Private Shared Function ExecuteStatement(scope As Scope, context As ElementContext, text As String, ByRef failure As String) As Result
            ' Replacement comes first, so a variable's value can supply any part of the statement,
            ' including an assignment.
            text = ScriptUtils.ReplaceMetaVariables(scope, text, "<%", "%>")
            Dim variable As String = Nothing
            Dim eq As Integer = ScriptUtils.ScriptIndexOfOp(text, "="c, 0)
            ' Assignment needs an identifier before the "=": in "x = app.window" x is set, but
            ' "a.b = c" is not an identifier and is treated as an expression; eq of 0 or -1 means
            ' no assignment.
            If eq > 0 AndAlso IsName(text.Substring(0, eq).Trim()) Then
                variable = text.Substring(0, eq).Trim()
                text = text.Substring(eq + 1)
            End If

            Dim factory As ResolverFactory = ResolverFactory.RunTimeInstance
            Dim prev As ElementAccessor = Nothing
            ' Each element is resolved against the result of the one before it.
            For Each element As String In ScriptUtils.ScriptSplit2(text, ".")
                Dim accessor As ElementAccessor = ParseElement(element.Trim(), prev)
                ' Only the first element, and only without parentheses, can name a variable:
                ' "x.Click()" looks up x, but "x()" is always resolved. A variable found is used
                ' as-is, without resolvers.
                Dim variableValue As Result = If(prev Is Nothing AndAlso element.IndexOf("("c) = -1, scope.FindVariable(accessor.name), Nothing)
                If variableValue IsNot Nothing Then
                    accessor.result = variableValue
                    accessor.resolved = True
                Else
                    ' The first element is resolved against the empty type's id; each later one
                    ' against the type of the previous result.
                    Dim subject As String = If(prev Is Nothing, EmptyType.Id, prev.result.TypeId)
                    Resolve(factory, scope, context, accessor, subject)
                    If Not accessor.resolved Then
                        failure = "no command resolves '" & element.Trim() & "' on a subject of type '" & subject & "'"
                        Return Nothing
                    End If
                End If
                prev = accessor
            Next
            If variable IsNot Nothing Then
                ' The variable receives the last element's result.
                scope.SetVariable(variable, prev.result)
            End If
            Return prev.result
        End Function

        ''' <summary>Tries the actions of each candidate resolver in turn until one resolves the element.</summary>
        Private Shared Sub Resolve(factory As ResolverFactory, scope As Scope, context As ElementContext, accessor As ElementAccessor, subject As String)
            ' Resolvers are tried in the order FindResolvers gives; within each, the first action
            ' that can handle the element and leaves a resolved, non-Nothing result wins, and the
            ' resolver's TypeId is recorded as the method.
            For Each resolver As IElementResolver In factory.FindResolvers(accessor.name, subject)
                For Each action As ElementResolverAction In resolver.Actions
                    If action.CanHandle(resolver, scope, context, accessor) Then
                        action.Execute(resolver, scope, context, accessor)
                        ' An action that runs but leaves result Nothing does not count, and the
                        ' search goes on.
                        If accessor.resolved AndAlso accessor.result IsNot Nothing Then
                            accessor.method = resolver.TypeId
                            Return
                        End If
                    End If
                Next
            Next
            ' Cleared because an action may have set resolved while giving no result.
            accessor.resolved = False
        End Sub

        ''' <summary>"Name" or "Name(argument, ...)": arguments are split at commas outside quotes and brackets.</summary>
        Private Shared Function ParseElement(element As String, prev As ElementAccessor) As ElementAccessor
            Dim params As New List(Of String)
            Dim name As String = element
            Dim open As Integer = ScriptUtils.ScriptIndexOfOp(element, "("c, 0)
            If open <> -1 Then
                name = element.Substring(0, open).Trim()
                ' The close is the last ")" after the open, so nested calls stay inside the
                ' arguments.
                Dim close As Integer = ScriptUtils.ScriptLastIndexOfOp2(element, ")", open)
                ' With no ")", the arguments run to the end of the element.
                If close = -1 Then
                    close = element.Length
                End If
                Dim args As String = element.Substring(open + 1, close - open - 1)
                ' "Name()" gives no parameters, not one empty one.
                If args.Trim().Length > 0 Then
                    params.AddRange(ScriptUtils.ScriptSplit2(args, ",").Select(Function(a) a.Trim()))
                End If
            End If
            Return New ElementAccessor(name, params, prev)
        End Function

        Private Shared Function IsName(s As String) As Boolean
            ' A letter or "_" first, then letters, digits or "_": "x1" and "_a" pass, "1x" and ""
            ' do not.
            Return s.Length > 0 AndAlso (Char.IsLetter(s(0)) OrElse s(0) = "_"c) AndAlso s.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c)
        End Function
    End Class
End Namespace
