' Adds a chainable member that switches on click-and-restore behaviour for a go board and hands
' the same board on. The single action writes the ClickAndRestore flag onto the BoardInfo object
' held by the previous result. The setting stays with that object for every later step that uses
' it, and nothing here turns it off again.
Imports System.ComponentModel.Composition
Imports Cyrevan.Script.Common
Imports Cyrevan.Script.Common.ScriptUtils
Imports Cyrevan.Script.Go.Utils


Namespace resolvers

    ''' <summary>
    ''' clickandrestore binds to a board, each click on a board will click and restore
    ''' this property of a board is likely to stay
    ''' </summary>
    ''' <remarks></remarks>
    <Export(GetType(IElementResolver))> _
    Public Class EnableClickAndRestoreResolver : Inherits AbstractGoElementResolver

        Public Sub New()
            m_attributes = ResolverActionAttributes.OneParam
        End Sub

        Protected Overrides Sub InitializeMetadata()
            Dim action_noparam As New action_noparam(ResolverActionAttributes.OneParam)
            _actions.Add(action_noparam)

        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "EnableClickAndRestore"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Shared ReadOnly Property Id() As String
            Get
                Return "go.enableclickandrestore"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId() As String
            Get
                Return Id
            End Get
        End Property

        '   <board>.enableclickandrestore
        Public Class action_noparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("noparam", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Only calls without arguments are handled.
                Return accessor.Has0Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                ' A previous result that is not a BoardInfo makes the cast throw.
                Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)
                ' No refresh happens here; the flag is set on the existing object, which is shared
                ' with anything else that holds this BoardInfo.
                board.ClickAndRestore = True
                ' Returning the incoming result unchanged keeps the GoBot type, so further board
                ' members can follow this one.
                accessor.result = accessor.prev.result
                accessor.resolved = True
                Return accessor.result
            End Function
        End Class

    End Class
End Namespace
