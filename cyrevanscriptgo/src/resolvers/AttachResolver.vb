' Attaches a bot to a Go subject by letting the user configure it in a modal dialog. The single
' one-parameter action opens dlgGoBotConfig with the parameter as its title and waits for it to
' close. When the user confirmed, it returns the dialog's Bot as a GoBot result. Cancelling, or
' closing the dialog without a bot, leaves the accessor unresolved, so the attach step produces no
' result.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Imports System.Windows.Automation
Imports cyrevan.script.winapp
Imports cyrevan.ocr

Namespace resolvers
    <Export(GetType(IElementResolver))>
    Public Class AttachResolver
        Inherits AbstractGoElementResolver

        Protected Overrides Sub InitializeMetadata()
            Dim action_1param As New action_oneparam(ResolverActionAttributes.Action)
            Me._actions.Add(action_1param)
        End Sub


		Public Sub New()
			Me.m_attributes =ResolverActionAttributes.Action
		End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return "Attach"
			End Get
		End Property

		Public Overrides ReadOnly Property ResultTypeIds As String
			Get
				Return GoBotType.Id
			End Get
		End Property

		Public Overrides ReadOnly Property SubjectTypeIds As String
			Get
				Return GoType.Id
			End Get
		End Property

		Public Class action_oneparam
			Inherits ElementResolverAction

			Public Sub New(attributes As ResolverActionAttributes)
				MyBase.New("a1", attributes, GoType.Id, GoBotType.Id)
			End Sub

			Public Overrides Function CanHandle(resolver As IElementResolver,
			                                    scope As Scope,
			                                    context As ElementContext,
			                                    accessor As ElementAccessor) _
				As Boolean
				If accessor.Has1Params Then
					Return True
				End If
				Return False
			End Function

			Public Overrides Function Execute(resolver As IElementResolver,
			                                  scope As Scope,
			                                  context As ElementContext,
			                                  accessor As ElementAccessor) _
				As Object
				Dim dlg As New dlgGoBotConfig

				' The parameter text is used as given for the window title, without the quote
				' stripping the other Go resolvers apply.
				dlg.Text = accessor.param1
				' ShowDialog blocks the script until the user closes the window.
				dlg.ShowDialog()

				If dlg.DialogResult = Windows.Forms.DialogResult.OK AndAlso dlg.Bot IsNot Nothing Then
					accessor.result = GoBotType.Result(dlg.Bot)
					accessor.resolved = True
				Else
					accessor.resolved = False
				End If
				' The bot is placed in the result before the dialog is disposed.
				dlg.Dispose()

				' When the dialog was not confirmed, this returns whatever accessor.result held
				' before.
				Return accessor.result
			End Function
		End Class

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.attach"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property
    End Class


End Namespace
