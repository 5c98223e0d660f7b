Imports System.IO
Imports System.Reflection

Namespace cyrevan.script.common
    ''' <summary>Facts about the running application.</summary>
    Public Class MeUtils
        ''' <summary>The name of the program's executable, without extension.</summary>
        Public Shared Function AppName() As String
            Dim entry As Assembly = Assembly.GetEntryAssembly()
            If entry IsNot Nothing Then
                Return entry.GetName().Name
            End If
            Return Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName)
        End Function

        ''' <summary>The application's own folder under the user's application data; callers create it.</summary>
        Public Shared Function AppConfigDirectory() As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppName())
        End Function
    End Class

    ''' <summary>Something that can tell which script file it shows.</summary>
    Public Interface IScriptProvider
        Function ScriptFilePath() As String
    End Interface
End Namespace
