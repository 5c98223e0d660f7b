' Reads the full move list from a Go board that an earlier step produced and returns it as a
' string result. The single parameterless action, registered in InitializeMetadata, takes the
' BoardInfo from the previous accessor result and refreshes it through GoUtils. It then publishes
' AllMovesStr only when that string is a valid move string or Nothing. Any other text, or an
' element or board that becomes unavailable during the refresh, returns without this code setting
' the resolved flag.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Imports System.Windows.Automation
Imports cyrevan.script.winapp
Imports cyrevan.ocr

Namespace resolvers
    ''' <summary>
    ''' Returns the moves of a Go board.
    ''' </summary>
    <Export(GetType(IElementResolver))>
    Public Class AllMovesResolver
        Inherits AbstractGoElementResolver 

        Protected Overrides Sub InitializeMetadata()
            Dim action_noparam As New action_noparam(ResolverActionAttributes.Command)
            Me._actions.Add(action_noparam)
        End Sub

		Public Sub New()
			' The resolver advertises both Selection and Command, while the single action
			' registered above carries only Command.
			Me.m_attributes =ResolverActionAttributes.Selection Or ResolverActionAttributes.Command
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return "allmoves"
			End Get
		End Property

		Public Overrides ReadOnly Property ResultTypeIds As String
			Get
				Return StringType.Id
			End Get
		End Property

		Public Overrides ReadOnly Property SubjectTypeIds As String
			Get
				Return GoBotType.Id
			End Get
		End Property

		Public Class action_noparam
			Inherits ElementResolverAction

			Public Sub New(attributes As ResolverActionAttributes)
				MyBase.New("noparam", attributes, GoBotType.Id, StringType.Id)
			End Sub

			Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Boolean
				If accessor.Has0Params Then
					Return True
				End If
				Return False
			End Function

			Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
				' DirectCast throws InvalidCastException if the previous result holds anything
				' other than a BoardInfo, and no check comes before it.
				Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
				Try
					' The refreshed board replaces the local reference, so AllMovesStr reflects
					' the board as it is now rather than as it was when it was detected.
					bi = GoUtils.RefreshGoBoard(bi)
					Dim am As String = bi.AllMovesStr
					If BoardInfo.IsValidMoveSTR(am) Then
						accessor.result = StringType.Result(am)
						accessor.resolved = True
					ElseIf am Is Nothing Then
						' A Nothing move list still counts as success and produces the no-argument
						' string result, so a board without readable moves resolves too.
						accessor.result = StringType.Result()
						accessor.resolved = True
					End If
				Catch ex As ElementNotAvailableException
				Catch ex2 As GoBoardUnavailableException
				End Try

				' After either swallowed exception this returns whatever accessor.result already
				' held.
				Return accessor.result
			End Function

		End Class

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.allmoves"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Unique key used by UI
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "allmoves"
            End Get
        End Property
    End Class


End Namespace
