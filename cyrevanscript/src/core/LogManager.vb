Imports cyrevan.script.common

Namespace cyrevan.core
    ''' <summary>The registered script logs, the line being run, and the request to abort the run.</summary>
    Public Class LogManager
        Private Shared ReadOnly s_instance As New LogManager()
        Private ReadOnly m_logs As New List(Of IScriptLog)

        Public Shared ReadOnly Property Instance As LogManager
            Get
                Return s_instance
            End Get
        End Property

        ''' <summary>Set to stop the running script before its next line.</summary>
        Public Property Aborted As Boolean

        ''' <summary>The script line being run.</summary>
        Public Property CurrentScriptNode As LinkedListNode(Of ScriptLine)

        Public Sub AddScriptLog(log As IScriptLog)
            SyncLock m_logs
                If Not m_logs.Contains(log) Then
                    m_logs.Add(log)
                End If
            End SyncLock
        End Sub

        Public Sub RemoveScriptLog(log As IScriptLog)
            SyncLock m_logs
                m_logs.Remove(log)
            End SyncLock
        End Sub

        ''' <summary>The registered log of that name, or Nothing.</summary>
        Public Function FindScriptLog(name As String) As IScriptLog
            SyncLock m_logs
                Return m_logs.FirstOrDefault(Function(l) l.Name = name)
            End SyncLock
        End Function

        ''' <summary>Hands an entry of one level to every enabled log that takes that level.</summary>
        Friend Sub Log(level As IScriptLog.LogLevels, instanceId As Integer, iLineIndex As Integer, iFileIndex As Integer, iFileLineNumber As Integer, sCategory As String, sMessage As String)
            Dim logs As IScriptLog()
            SyncLock m_logs
                logs = m_logs.Where(Function(l) l.Enabled AndAlso (l.LogLevel And level) <> 0).ToArray()
            End SyncLock
            Dim tick As Long = DateTime.Now.Ticks
            For Each l As IScriptLog In logs
                Select Case level
                    Case IScriptLog.LogLevels.Progress
                        l.Progress(instanceId, tick, iLineIndex, iFileIndex, iFileLineNumber, sCategory, sMessage)
                    Case IScriptLog.LogLevels.Info
                        l.Info(instanceId, tick, iLineIndex, iFileIndex, iFileLineNumber, sCategory, sMessage)
                    Case IScriptLog.LogLevels.Warn
                        l.Warn(instanceId, tick, iLineIndex, iFileIndex, iFileLineNumber, sCategory, sMessage)
                    Case Else
                        l.Error(instanceId, tick, iLineIndex, iFileIndex, iFileLineNumber, sCategory, sMessage)
                End Select
            Next
        End Sub
    End Class
End Namespace
