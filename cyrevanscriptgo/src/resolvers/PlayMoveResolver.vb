' Plays moves on a go board from a script, then passes the same board on for further calls. Two
' actions are registered, one whose CanHandle accepts exactly one argument and one that accepts
' exactly two, and both run the same Execute logic. A single argument is a comma-separated move
' list played whole through GoUtils.PlayMove. A second argument is a 1-based position that selects
' one move from that list. The board comes from the previous step's result and is never replaced,
' and a vanished UI element leaves the call unresolved.
Imports System.ComponentModel.Composition
Imports Cyrevan.Script.Common
Imports Cyrevan.Script.Common.ScriptUtils
Imports Cyrevan.Script.Go.Utils
Imports System.Windows.Automation


Namespace resolvers

    <Export(GetType(IElementResolver))> _
    Public Class PlayMoveResolver : Inherits AbstractGoElementResolver

        Public Sub New()
            ' The resolver is marked for any argument count, since it serves both the one- and
            ' two-argument forms.
            m_attributes = ResolverActionAttributes.AnyParams
        End Sub

        Protected Overrides Sub InitializeMetadata()
            'Register action: .playmove(moves)
            Dim action_oneparam As New action_oneparam(ResolverActionAttributes.AnyParams)
            _actions.Add(action_oneparam)

            'Register action: .playmove(moves, position)
            Dim action_twoparam As New action_twoparam(ResolverActionAttributes.AnyParams)
            ' Registered after the one-argument action; the two differ only in the argument count
            ' their CanHandle accepts.
            _actions.Add(action_twoparam)

        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "PlayMove"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return Cyrevan.Script.Go.GoBotType.Id
            End Get
        End Property

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.playmove"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property


        ' break down a CombinedMove into individual moves
        ' <board>.playmove(AA,111,11,aa)
        Public Class action_oneparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
                ' Accepts exactly one argument.
                Return accessor.Has1Params
            End Function

            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' Execute checks the argument count again and branches on it, so the same body
                ' serves both forms.
                If accessor.Has1Params Then
                    ' Break down the param1 into individual moves, and then play each move
                    Dim gobot As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)

                    Dim strMoves As String = UndoubleQuotes(accessor.param1)

                    If Not String.IsNullOrEmpty(strMoves) Then
                        ' Trim(","c) removes only leading and trailing commas: ",AA,11," becomes
                        ' "AA,11", and inner separators stay.
                        strMoves = strMoves.Trim(","c)
                    End If

                    ' If the board's element disappears while playing, resolved is set to False
                    ' and accessor.result keeps whatever it held before.
                    Try
                        ' An invalid move string is not played, but the call still resolves and
                        ' returns the board.
                        If Utils.BoardInfo.IsValidMoveSTR(strMoves) Then
                            GoUtils.PlayMove(gobot, strMoves)
                        End If
                        ' Passing the previous result through keeps the GoBot type so calls can be
                        ' chained.
                        accessor.result = accessor.prev.result
                        accessor.resolved = True
                    Catch ex As ElementNotAvailableException
                        ' element is no longer available. Do nothing
                        accessor.resolved = False
                    End Try

                ElseIf accessor.Has2Params Then
                    ' Break down the param1 into individual moves, and then play each move
                    Dim gobot As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)

                    Dim strMoves As String = UndoubleQuotes(accessor.param1)

                    If Not String.IsNullOrEmpty(strMoves) Then
                        strMoves = strMoves.Trim(","c)
                    End If
                    ' The second argument is unwrapped the same way as the first before it is
                    ' parsed.
                    Dim param2 As String = UndoubleQuotes(accessor.param2)
                    Dim pos As Integer = 0
                    ' The count is taken from the trimmed list before the list is validated.
                    Dim moveCount As Integer = BoardInfo.GetMovesCount(strMoves)
                    ' A position that is not a whole number leaves pos at 0. The range check below
                    ' then fails, and the call stays unresolved.
                    Integer.TryParse(param2, pos)
                    ' Position is 1-based: for a list that GetMovesCount reports as 3 moves,
                    ' values 1 to 3 pass, while 0 or 4 skip playing and leave the call unresolved.
                    If pos > 0 AndAlso pos <= moveCount Then
                        If Utils.BoardInfo.IsValidMoveSTR(strMoves) Then
                            ' GetMoves is asked for one move starting at pos, and the extracted
                            ' text is validated again before it is played.
                            strMoves = Utils.BoardInfo.GetMoves(strMoves, pos, 1)

                            Try
                                If Utils.BoardInfo.IsValidMoveSTR(strMoves) Then
                                    GoUtils.PlayMove(gobot, strMoves)
                                End If
                                accessor.result = accessor.prev.result
                                accessor.resolved = True
                            Catch ex As ElementNotAvailableException
                                ' element is no longer available. Do nothing
                                accessor.resolved = False
                            End Try
                        End If
                    End If
                End If

                ' On the paths that set nothing, accessor.result is returned as it stood on entry.
                Return accessor.result
            End Function

        End Class

        ' <board>.playmove(AA,111,11,aa)
        Public Class action_twoparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("a2", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Accepts exactly two arguments.
                Return accessor.Has2Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                If accessor.Has1Params Then
                    ' Break down the param1 into individual moves, and then play each move
                    Dim gobot As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)

                    ' Same one-argument handling as in action_oneparam: unquote, trim outer
                    ' commas, validate, play.
                    Dim strMoves As String = UndoubleQuotes(accessor.param1)

                    If Not String.IsNullOrEmpty(strMoves) Then
                        strMoves = strMoves.Trim(","c)
                    End If

                    Try
                        If Utils.BoardInfo.IsValidMoveSTR(strMoves) Then
                            GoUtils.PlayMove(gobot, strMoves)
                        End If
                        accessor.result = accessor.prev.result
                        accessor.resolved = True
                    Catch ex As ElementNotAvailableException
                        ' element is no longer available. Do nothing
                        accessor.resolved = False
                    End Try

                ElseIf accessor.Has2Params Then
                    ' Break down the param1 into individual moves, and then play each move
                    Dim gobot As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)

                    Dim strMoves As String = UndoubleQuotes(accessor.param1)

                    If Not String.IsNullOrEmpty(strMoves) Then
                        strMoves = strMoves.Trim(","c)
                    End If
                    Dim param2 As String = UndoubleQuotes(accessor.param2)
                    Dim pos As Integer = 0
                    Dim moveCount As Integer = BoardInfo.GetMovesCount(strMoves)
                    Integer.TryParse(param2, pos)
                    ' Same 1-based range check as in action_oneparam; out-of-range or non-numeric
                    ' positions leave the call unresolved.
                    If pos > 0 AndAlso pos <= moveCount Then
                        If Utils.BoardInfo.IsValidMoveSTR(strMoves) Then
                            strMoves = Utils.BoardInfo.GetMoves(strMoves, pos, 1)

                            Try
                                If Utils.BoardInfo.IsValidMoveSTR(strMoves) Then
                                    GoUtils.PlayMove(gobot, strMoves)
                                End If
                                ' Only the single selected move was played; the board result is
                                ' passed on unchanged.
                                accessor.result = accessor.prev.result
                                accessor.resolved = True
                            Catch ex As ElementNotAvailableException
                                ' element is no longer available. Do nothing
                                accessor.resolved = False
                            End Try
                        End If
                    End If
                End If

                Return accessor.result
            End Function

        End Class


    End Class
End Namespace
