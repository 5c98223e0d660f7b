' Detects a Go board inside a window element and turns it into the GoBot value that the other Go
' resolvers here consume. The single parameterless action checks that the previous result is a
' winapp element wrapping an AutomationElement. It passes that element to
' GoUtils.FindGoBoard_prototype and wraps a non-null BoardInfo as a GoBot result. When the
' previous value has another type, no board is found, or the element or board becomes unavailable,
' the action returns accessor.result untouched without marking it resolved.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Imports System.Windows.Automation
Imports cyrevan.script.winapp
Imports cyrevan.ocr
Imports cyrevan.utils

Namespace resolvers
    <Export(GetType(IElementResolver))>
    Public Class DetectGoBoardResolver
        Inherits AbstractGoElementResolver

        Protected Overrides Sub InitializeMetadata()
            Dim action_0param As New action_noparam(ResolverActionAttributes.TapProperty)
            Me._actions.Add(action_0param)
        End Sub

		Public Sub New()
			Me.m_attributes =ResolverActionAttributes.TapProperty
		End Sub


		Public Class action_noparam
			Inherits ElementResolverAction

			Public Sub New(attributes As ResolverActionAttributes)
				MyBase.New("noparam", attributes, cyrevan.script.winapp.WinappElementType.Id, GoBotType.Id)
			End Sub

			Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As [Boolean]
				If accessor.Has0Params Then
					Return True
				End If
				Return False
			End Function

			Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
				' Both the type id and the runtime type are checked, so a winapp result holding
				' some other object is skipped rather than failing the cast below.
				If (accessor.prev.result.TypeId = cyrevan.script.winapp.WinappElementType.Id AndAlso TypeOf accessor.prev.result.Obj Is AutomationElement) Then
					Dim currentElement As AutomationElement = DirectCast(accessor.prev.result.Obj, AutomationElement)

					Try
						Dim bi As BoardInfo = GoUtils.FindGoBoard_prototype(currentElement)
						If bi IsNot Nothing Then
							' This BoardInfo is the object that the AllMoves, PlayMove2, SaveBoard
							' and Snapshot resolvers later cast back out of the previous result.
							accessor.result = GoBotType.Result(bi)
							accessor.resolved = True

							Return accessor.result
						End If
					Catch ex As ElementNotAvailableException
					Catch ex2 As GoBoardUnavailableException
					End Try
				End If
				' Reached on every failure path, including the two swallowed exceptions.
				Return accessor.result
			End Function

		End Class

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.detectgoboard"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "detectgoboard"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return WinappElementType.Id
            End Get
        End Property

        ''' <summary>
        ''' Unique key used by UI
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "detectgoboard"
            End Get
        End Property
    End Class


End Namespace
