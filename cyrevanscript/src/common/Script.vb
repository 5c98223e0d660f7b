Imports System.IO

Namespace cyrevan.script.common
    ''' <summary>A loaded .uia file: its non-blank lines, each with its place in the file.</summary>
    Public Class Script
        Public ReadOnly ScriptFullName As String
        Public ReadOnly Lines As New LinkedList(Of ScriptLine)

        Public Sub New(file As String)
            ScriptFullName = Path.GetFullPath(file)
            Dim text As String() = ScriptUtils.ScriptFileToLines(ScriptFullName)
            For i As Integer = 0 To text.Length - 1
                If text(i).Trim().Length > 0 Then
                    Lines.AddLast(New ScriptLine(Me, text(i).Trim(), i))
                End If
            Next
        End Sub

        Public Function ScriptFolder() As String
            Return Path.GetDirectoryName(ScriptFullName)
        End Function

        Public Function ScriptName() As String
            Return Path.GetFileNameWithoutExtension(ScriptFullName)
        End Function
    End Class

    ''' <summary>One non-blank line of a script: a comment, a directive or a statement.</summary>
    Public Class ScriptLine
        Private ReadOnly m_script As Script
        Private ReadOnly m_text As String
        Private ReadOnly m_lineNumber As Integer

        Public Sub New(parent As Script, text As String, lineNumberInFile As Integer)
            m_script = parent
            m_text = text
            m_lineNumber = lineNumberInFile
        End Sub

        Public ReadOnly Property ParentScript As Script
            Get
                Return m_script
            End Get
        End Property

        Public ReadOnly Property ScriptLineText As String
            Get
                Return m_text
            End Get
        End Property

        ''' <summary>The 0-based index of the line in its file.</summary>
        Public Function ScriptLineNumberInFile() As Integer
            Return m_lineNumber
        End Function

        ''' <summary>
        ''' "#" alone or followed by white space starts a comment, "#" followed by anything else a
        ''' directive; neither is executed.
        ''' </summary>
        Public ReadOnly Property IsStatement As Boolean
            Get
                Return Not m_text.StartsWith("#")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The variables of a run. Statements of this language open no nested scopes, so every scope
    ''' is its own root.
    ''' </summary>
    Public Class Scope
        Private ReadOnly m_variables As New Dictionary(Of String, Result)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Where pictures taken during a run are stored.</summary>
        Public Property ScriptLogStoryboardFolder As String

        Public ReadOnly Property RootScope As Scope
            Get
                Return Me
            End Get
        End Property

        Public Function FindVariable(name As String) As Result
            Dim r As Result = Nothing
            m_variables.TryGetValue(name, r)
            Return r
        End Function

        Public Sub SetVariable(name As String, value As Result)
            m_variables(name) = value
        End Sub
    End Class

    ''' <summary>Where an element is resolved: the script line being run.</summary>
    Public Class ElementContext
        Public ReadOnly ScriptNode As LinkedListNode(Of ScriptLine)

        Public Sub New(node As LinkedListNode(Of ScriptLine))
            ScriptNode = node
        End Sub

        Public ReadOnly Property ScriptFolder As String
            Get
                Return ScriptNode.Value.ParentScript.ScriptFolder()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One element of a statement, "Name" or "Name(argument, ...)", with the element before it.
    ''' The arguments are kept as written, trimmed, quotes included.
    ''' </summary>
    Public Class ElementAccessor
        Public ReadOnly name As String
        Public ReadOnly params As IList(Of String)
        Public ReadOnly prev As ElementAccessor
        Public result As Result
        Public resolved As Boolean
        ''' <summary>The TypeId of the resolver that resolved the element.</summary>
        Public method As String

        Public Sub New(name As String, params As IList(Of String), prev As ElementAccessor)
            Me.name = name
            Me.params = params
            Me.prev = prev
        End Sub

        Public ReadOnly Property param1 As String
            Get
                Return Param(0)
            End Get
        End Property

        Public ReadOnly Property param2 As String
            Get
                Return Param(1)
            End Get
        End Property

        Public ReadOnly Property param3 As String
            Get
                Return Param(2)
            End Get
        End Property

        Private Function Param(i As Integer) As String
            If i < params.Count Then
                Return params(i)
            End If
            Return Nothing
        End Function

        Public ReadOnly Property Has0Params As Boolean
            Get
                Return params.Count = 0
            End Get
        End Property

        Public ReadOnly Property Has1Params As Boolean
            Get
                Return params.Count = 1
            End Get
        End Property

        Public ReadOnly Property Has2Params As Boolean
            Get
                Return params.Count = 2
            End Get
        End Property

        Public ReadOnly Property Has3Params As Boolean
            Get
                Return params.Count = 3
            End Get
        End Property

        ''' <summary>There is a first argument.</summary>
        Public ReadOnly Property HasParam1 As Boolean
            Get
                Return params.Count >= 1
            End Get
        End Property

        Public ReadOnly Property IsFirst As Boolean
            Get
                Return prev Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsNotFirst As Boolean
            Get
                Return prev IsNot Nothing
            End Get
        End Property

        ''' <summary>This language has no local end points other than the start of a statement.</summary>
        Public ReadOnly Property IsFirstOrPreviousIsLocalEndPoint As Boolean
            Get
                Return IsFirst
            End Get
        End Property
    End Class
End Namespace
