' Tests whether a board point holds a stone, optionally of a colour named by a prefix on the move
' text. The single action upper-cases the argument, keeps the text after its last comma, validates
' it with BoardInfo.IsValidMoveSTR and reads the point through BoardPointInfoByStr. The prefix
' then picks the rule: the black marker demands a black stone, the white marker a white one, and
' no marker accepts either colour.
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
    Public Class IsMoveResolver : Inherits AbstractGoElementResolver

        Public Sub New()
            m_attributes = ResolverActionAttributes.OneParam

        End Sub

        Protected Overrides Sub InitializeMetadata()
            ' <board>.ismove(move)
            Dim action_a1 As New action_oneparam(ResolverActionAttributes.OneParam)
            _actions.Add(action_a1)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "IsMove"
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
                Return "go.ismove"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId() As String
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' <board>.ismove(move)
        ''' </summary>
        ''' <remarks></remarks>
        Public Class action_oneparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, Cyrevan.Script.Go.GoBotType.Id, Cyrevan.Script.Common.BooleanType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Exactly one argument is accepted.
                Return accessor.Has1Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)
                ' Upper-casing happens first, so the comma split, the validation and the marker
                ' comparisons all work on the upper-case form of the argument.
                Dim move As String = UndoubleQuotes(accessor.param1).ToUpper()

                If Not String.IsNullOrEmpty(move) Then
                    If move.Contains(",") Then
                        ' Example: "19,black:3,aa" after upper-casing is "19,BLACK:3,AA", and only
                        ' "AA" is kept.
                        move = Trim(move.Substring(move.LastIndexOf(",") + 1)).Trim()
                    End If
                End If

                If BoardInfo.IsValidMoveSTR(move) Then
                    ' BoardPointInfoByStr receives the string with any colour marker still
                    ' attached.
                    Dim info As BoardPointInfo = board.BoardPointInfoByStr(move)
                    ' The colour is taken from the start of the kept text; a move with neither
                    ' marker falls to the last branch.
                    If move.StartsWith(BoardInfo.BlackMarker) Then
                        ' value is B3
                        If info.State = BoardPointStateShapes.Black Then
                            accessor.result = BooleanType.TrueResult
                        Else
                            accessor.result = BooleanType.FalseResult
                        End If
                    ElseIf move.StartsWith(BoardInfo.WhiteMarker) Then
                        ' values is W3
                        If info.State = BoardPointStateShapes.White Then
                            accessor.result = BooleanType.TrueResult
                        Else
                            accessor.result = BooleanType.FalseResult
                        End If
                    Else
                        ' With no colour marker any stone counts; an empty point, a cross or any
                        ' other state gives false.
                        If info.State = BoardPointStateShapes.Black OrElse info.State = BoardPointStateShapes.White Then
                            accessor.result = BooleanType.TrueResult
                        Else
                            accessor.result = BooleanType.FalseResult
                        End If
                    End If
                    ' Each of the three branches assigned a result, so the call always resolves
                    ' here.
                    accessor.resolved = True
                    Return accessor.result
                Else
                    ' Invalid move text resolves to false instead of leaving the call open.
                    accessor.result = BooleanType.FalseResult
                    accessor.resolved = True
                    Return accessor.result
                End If


            End Function
        End Class ' action_oneparam

    End Class
End Namespace
