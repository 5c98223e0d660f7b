' Exposes a hidden, argument-free script member that reports the current move of a go board as a
' string. The class is exported as an IElementResolver and registers one action in
' InitializeMetadata. That action takes the BoardInfo carried by the previous step's result,
' refreshes it through GoUtils.RefreshGoBoard, and turns its CurrentMoveStr into a string result.
' If the board's element or the board itself is unavailable, the call ends without setting a
' result.
Imports System.ComponentModel.Composition
Imports Cyrevan.Script.Common
Imports Cyrevan.Script.Common.ScriptUtils
Imports Cyrevan.Script.Go.Utils
Imports System.Windows.Automation


Namespace resolvers

    <Export(GetType(IElementResolver))> _
    Public Class CurrentMoveResolver : Inherits AbstractGoElementResolver

        Public Sub New()
            m_attributes = ResolverActionAttributes.NoParams Or ResolverActionAttributes.IsHidden
        End Sub

        Protected Overrides Sub InitializeMetadata()
            'Register action: .currentmove
            Dim action_noparam As New action_noparam(ResolverActionAttributes.NoParams Or ResolverActionAttributes.IsHidden)
            _actions.Add(action_noparam)

        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "currentmove"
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
                Return "go.currentmove"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "currentmove"
            End Get
        End Property
        ''' <summary>
        ''' Returns the current move of the board as a string.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class action_noparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("noparam", attributes, Cyrevan.Script.Go.GoBotType.Id, Cyrevan.Script.Common.StringType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Any call with arguments is refused, which matches the NoParams flag given at
                ' registration.
                Return accessor.Has0Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                ' The previous step must have produced a BoardInfo; CType throws
                ' InvalidCastException for any other object type.
                Dim board As BoardInfo = CType(accessor.prev.result.Obj, BoardInfo)
                Try
                    ' The refreshed board replaces the local reference, so the move is read from
                    ' what RefreshGoBoard returned rather than from the object passed in.
                    board = cyrevan.Script.Go.Utils.GoUtils.RefreshGoBoard(board)

                    Dim currentMove As String = board.CurrentMoveStr
                    ' A null or empty move still resolves, but to the argument-free
                    ' StringType.Result instead of a string value.
                    If String.IsNullOrEmpty(currentMove) Then
                        accessor.result = StringType.Result
                        accessor.resolved = True
                    Else
                        accessor.result = StringType.Result(currentMove)
                        accessor.resolved = True
                    End If
                Catch ex As ElementNotAvailableException
                    ' board is no longer present, do nothing.
                Catch ex As GoBoardUnavailableException
                    ' GoBoard is not available, do nothing.
                End Try

                ' When either exception is caught, neither result nor resolved is touched, so
                ' whatever accessor.result held on entry is returned.
                Return accessor.result
            End Function
        End Class

    End Class
End Namespace
