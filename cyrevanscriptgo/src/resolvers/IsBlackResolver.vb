' Answers whether one point of a go board holds a black stone, returning a boolean result. Its
' single action reads the BoardInfo from the previous step and a move string from the one
' argument. It keeps only the part after the last comma, validates it with
' BoardInfo.IsValidMoveSTR and looks the point up with BoardPointInfoByStr. Every call that
' reaches Execute resolves, and unusable input gives false rather than an error.
Imports System.ComponentModel.Composition
Imports Cyrevan.Script.Common
Imports Cyrevan.Script.Common.ScriptUtils
Imports Cyrevan.Script.Go.Utils


Namespace resolvers

    ''' <summary>
    ''' Determines if board point status matches
    ''' </summary>
    ''' <remarks></remarks>
    <Export(GetType(IElementResolver))> _
    Public Class IsBlackResolver : Inherits AbstractGoElementResolver

        Public Sub New()
            m_attributes = ResolverActionAttributes.OneParam

        End Sub

        Protected Overrides Sub InitializeMetadata()
            ' <board>.isblack(move)
            Dim action_a1 As New action_oneparam(ResolverActionAttributes.OneParam)
            _actions.Add(action_a1)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "IsBlack"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return Cyrevan.Script.Common.BooleanType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return Cyrevan.Script.Go.GoBotType.Id
            End Get
        End Property

        Public Shared ReadOnly Property Id() As String
            Get
                Return "go.isblack"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId() As String
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' <board>.isblack(move)
        ''' <board>.isblack("black11")
        ''' <board>.isblack("white:11")
        ''' <board>.isblack("9,white:1,20")
        ''' <board>.isblack("19,black:3,aa")
        '''</summary>
        ''' <remarks></remarks>
        Public Class action_oneparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, Cyrevan.Script.Go.GoBotType.Id, Cyrevan.Script.Common.BooleanType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Exactly one argument is required.
                Return accessor.Has1Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)
                Dim move As String = UndoubleQuotes(accessor.param1)

                ' The null-or-empty guard keeps Contains from being called on Nothing; such a
                ' value falls through to validation unchanged.
                If Not String.IsNullOrEmpty(move) Then
                    If move.Contains(",") Then
                        ' Only the last comma-separated field survives: "9,white:1,20" becomes
                        ' "20" and "19,black:3,aa" becomes "aa", so leading fields in the argument
                        ' are ignored.
                        move = Trim(move.Substring(move.LastIndexOf(",") + 1)).Trim()
                    End If
                End If

                ' Validation runs before the lookup, so BoardPointInfoByStr only sees strings that
                ' IsValidMoveSTR accepted.
                If BoardInfo.IsValidMoveSTR(move) Then
                    Dim info As BoardPointInfo = board.BoardPointInfoByStr(move)
                    ' True only for the Black state; white stones, crosses and any other state
                    ' give false.
                    accessor.result = BooleanType.Result(info.State = BoardPointStateShapes.Black)
                    accessor.resolved = True
                    Return accessor.result
                Else
                    ' An invalid move is still marked resolved, with a false value, so a bad move
                    ' and a point that is not black give the same answer.
                    accessor.result = BooleanType.FalseResult
                    accessor.resolved = True
                    Return accessor.result
                End If


            End Function
        End Class ' action_oneparam

    End Class
End Namespace
