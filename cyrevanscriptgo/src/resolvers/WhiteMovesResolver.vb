' Returns the white moves of a go board as a string. The single action refreshes the BoardInfo
' held by the previous result through GoUtils.RefreshGoBoard and reads WhiteMovesStr. That leads
' to one of three outcomes: a valid move string becomes a string result, Nothing becomes the
' argument-free StringType.Result, and any other text leaves the call unresolved.
Imports System.ComponentModel.Composition
Imports Cyrevan.Script.Common
Imports Cyrevan.Script.Common.ScriptUtils
Imports Cyrevan.Script.Go.Utils
Imports System.Windows.Automation


Namespace resolvers

    <Export(GetType(IElementResolver))> _
    Public Class WhiteMovesResolver : Inherits AbstractGoElementResolver

        Public Sub New()
            m_attributes = ResolverActionAttributes.NoParams Or ResolverActionAttributes.IsHidden
        End Sub

        Protected Overrides Sub InitializeMetadata()
            'Register action: .whitemoves
            Dim action_noparam As New action_noparam(ResolverActionAttributes.NoParams)
            _actions.Add(action_noparam)

        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "WhiteMoves"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return Cyrevan.Script.Common.StringType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return Cyrevan.Script.Go.GoBotType.Id
            End Get
        End Property

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.whitemoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "whitemoves"
            End Get
        End Property

        ''' <summary>
        ''' Assume that black and white moves may have canceled each other. If white moves exists,
        ''' this results "result is string" the white move else result is null
        ''' </summary>
        ''' <remarks>.whitemoves
        '''</remarks>
        Public Class action_noparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("noparam", attributes, Cyrevan.Script.Go.GoBotType.Id, StringType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Any call with arguments is refused.
                Return accessor.Has0Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                ' The cast throws if the previous result does not hold a BoardInfo.
                Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)
                Try

                    ' The refreshed board replaces the local one, so the moves are read from what
                    ' RefreshGoBoard returned.
                    board = cyrevan.Script.Go.Utils.GoUtils.RefreshGoBoard(board)

                    Dim whiteMoves As String = board.WhiteMovesStr

                    ' Validity is tested first; a non-null string that IsValidMoveSTR rejects
                    ' matches neither branch and leaves result and resolved as they were.
                    If BoardInfo.IsValidMoveSTR(whiteMoves) Then
                        accessor.result = StringType.Result(whiteMoves)
                        accessor.resolved = True

                    ElseIf whiteMoves Is Nothing Then
                        ' A null string still resolves, to the argument-free StringType.Result
                        ' rather than a string value.
                        accessor.result = StringType.Result
                        accessor.resolved = True
                    End If

                Catch ex As ElementNotAvailableException
                    ' board is no longer present, do nothing.
                End Try

                ' Only ElementNotAvailableException is caught here; after that catch the return
                ' value is whatever accessor.result held on entry.
                Return accessor.result
            End Function
        End Class



    End Class
End Namespace
