' Plays moves on a detected Go board and passes the same board on, so later steps can chain. Two
' actions are registered: "a1" accepts one parameter and "a2" accepts two. Their Execute bodies
' share one structure but call GoUtils.PlayMove and GoUtils.PlayMove2 respectively. With one
' parameter the whole move list is played; with two, the second parameter picks a single move by
' its number. Each branch strips quotes and surrounding commas first and validates the list with
' BoardInfo.IsValidMoveSTR, and an element that disappears during play marks the accessor
' unresolved.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Imports System.Windows.Automation
Imports cyrevan.script.winapp
Imports cyrevan.ocr
Imports cyrevan.utils

Namespace resolvers
    <Export(GetType(IElementResolver))>
    Public Class PlayMove2Resolver
        Inherits AbstractGoElementResolver

        Protected Overrides Sub InitializeMetadata()
            Dim action_oneparam As New action_oneparam(ResolverActionAttributes.Action)
            Me._actions.Add(action_oneparam)
            Dim action_twoparam As New action_twoparam(ResolverActionAttributes.Action)
            ' Each action's CanHandle tests the parameter count, so the number of arguments in the
            ' script call decides which action runs.
            Me._actions.Add(action_twoparam)
        End Sub

		Public Sub New()
			Me.m_attributes =ResolverActionAttributes.Action
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return "PlayMove2"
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

		Public Class action_oneparam
			Inherits ElementResolverAction

			Public Sub New(attributes As ResolverActionAttributes)
				MyBase.New("a1", attributes, GoBotType.Id, GoBotType.Id)
			End Sub

			Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As [Boolean]
				If accessor.Has1Params Then
					Return True
				End If
				Return False
			End Function

			Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
				' Execute handles both parameter counts, even though CanHandle admits this action
				' only with one.
				If accessor.Has1Params Then
					Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
					' Surrounding double quotes are removed before the list is checked.
					Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
                    ' The guard keeps Trim away from a Nothing or empty value. Trim(","c) drops
                    ' only leading and trailing commas, so "x,y," becomes "x,y" while the inner
                    ' separators stay.
                    If Not String.IsNullOrEmpty(moves) Then
                        moves = moves.Trim(","c)
                    End If
                    Try
                        ' An invalid list plays nothing but still falls through to mark the step
                        ' resolved.
                        If (BoardInfo.IsValidMoveSTR(moves)) Then
                            GoUtils.PlayMove(bi, moves)
                        End If
                        ' Passing the previous GoBot result through unchanged lets the next call
                        ' act on the same board.
                        accessor.result = accessor.prev.result
                        accessor.resolved = True
                    Catch ex As ElementNotAvailableException
                        ' Only ElementNotAvailableException is caught here; other exceptions from
                        ' PlayMove propagate to the caller.
                        accessor.resolved = False
                    End Try
                ElseIf accessor.Has2Params Then
                    Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                    Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
                    If Not String.IsNullOrEmpty(moves) Then
                        moves = moves.Trim(","c)
                    End If
                    Dim moveNoStr As String = ScriptUtils.UndoubleQuotes(accessor.param2)
                    Dim moveNo As Integer = 0
                    ' The count is taken from the trimmed list before the list has been validated.
                    Dim movesCount As Integer = BoardInfo.GetMovesCount(moves)

                    ' A move number that is not a whole number stays 0, which fails the range check
                    ' below, so nothing is played.
                    Integer.TryParse(moveNoStr, moveNo)

                    ' The move number must be in 1..movesCount, e.g. 1 to 5 for a five-move list.
                    ' Outside that range the accessor is left unresolved.
                    If moveNo > 0 AndAlso moveNo <= movesCount AndAlso BoardInfo.IsValidMoveSTR(moves) Then
                        ' Only the move at this number, the one entry that GetMoves selects from it,
                        ' is played.
                        moves = BoardInfo.GetMoves(moves, moveNo, 1)

                        Try
                            If (BoardInfo.IsValidMoveSTR(moves)) Then
                                GoUtils.PlayMove(bi, moves)
                            End If
                            accessor.result = accessor.prev.result
                            accessor.resolved = True
                        Catch ex As ElementNotAvailableException
                            accessor.resolved = False
                        End Try
                    Else
                        'no move to play
                    End If
                    
                End If

                ' In the out-of-range case neither result nor resolved is set here, so whatever
                ' the accessor already held is returned.
                Return accessor.result
            End Function
        End Class

        Public Class action_twoparam
            Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("a2", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As [Boolean]
                If accessor.Has2Params Then
                    Return True
                End If
                Return False
            End Function

            ''' <summary>
            ''' Same flow as action_oneparam.Execute, with GoUtils.PlayMove2 in place of
            ''' GoUtils.PlayMove in both branches.
            ''' </summary>
            Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                If accessor.Has1Params Then
                    Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                    Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
                    If Not String.IsNullOrEmpty(moves) Then
                        moves = moves.Trim(","c)
                    End If
                    Try
                        If (BoardInfo.IsValidMoveSTR(moves)) Then
                            GoUtils.PlayMove2(bi, moves)
                        End If
                        accessor.result = accessor.prev.result
                        accessor.resolved = True
                    Catch ex As ElementNotAvailableException
                        accessor.resolved = False
                    End Try

                ElseIf accessor.Has2Params Then
                    Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
                    Dim moves As String = ScriptUtils.UndoubleQuotes(accessor.param1)
                    If Not String.IsNullOrEmpty(moves) Then
                        moves = moves.Trim(","c)
                    End If
                    Dim moveNoStr As String = ScriptUtils.UndoubleQuotes(accessor.param2)
                    Dim moveNo As Integer = 0
                    ' Example: with a three-move list and a second parameter of "2", moveNo is 2,
                    ' which is within 1..3, so GetMoves(moves, 2, 1) yields the single second
                    ' move. A value of "0", "4" or "x" plays nothing.
                    Dim movesCount As Integer = BoardInfo.GetMovesCount(moves)

                    Integer.TryParse(moveNoStr, moveNo)

                    ' The move number must be in 1..movesCount, and the full list must be valid
                    ' before it is cut.
                    If moveNo > 0 AndAlso moveNo <= movesCount AndAlso BoardInfo.IsValidMoveSTR(moves) Then
                        moves = BoardInfo.GetMoves(moves, moveNo, 1)

                        Try
                            If (BoardInfo.IsValidMoveSTR(moves)) Then
                                ' The cut list is checked again, so if GetMoves returns an invalid
                                ' selection, nothing is played while the step still resolves.
                                GoUtils.PlayMove2(bi, moves)
                            End If
                            accessor.result = accessor.prev.result
                            accessor.resolved = True
                        Catch ex As ElementNotAvailableException
                            ' Only ElementNotAvailableException turns into an unresolved step;
                            ' other exceptions from PlayMove2 propagate.
                            accessor.resolved = False
                        End Try
                    Else
                        'no move to play
                    End If

                End If

                ' When the move number is out of range, the accessor comes back with neither
                ' result nor resolved set by this method.
                Return accessor.result
            End Function
        End Class

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.playmove2"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property
    End Class


End Namespace
